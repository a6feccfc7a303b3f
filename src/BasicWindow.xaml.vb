Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports OfficeOpenXml

''' <summary>
''' Exports the basic ledger of every person with all related information as an Excel workbook
''' or a CSV file into a chosen folder, then shows a summary in PreservationWindow.
''' </summary>
Public Class BasicWindow

    Public ReadOnly Property ConnectionString As String
        Get
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", DBfilePath, DBPassword)
        End Get
    End Property

    Public Property DBfilePath As String
    Public Property DBPassword As String = "<DB_PASSWORD>"

    Public Property 総保存回数 As Integer = 0
    Public Property 上書き保存回数 As Integer = 0
    Public Property 保存ファイル名リスト As New List(Of String)
    Public Property 保存状態リスト As New List(Of String)

    Private Property DT As New DataTable
    Private Property ErrorFlag As Boolean = False

    ''' <summary>
    ''' StrAll already holds the column list and the FROM clause for Excel.
    ''' </summary>
    Private Property ExcelStr As String = "SELECT " & StrAll & " ORDER BY 基本台帳２.名前ID"

    ''' <summary>
    ''' CS基本台帳 comes first, then every other CS fragment; FROM opens one "(" for each of the 19
    ''' ")" in the LJ fragments.
    ''' </summary>
    Private Property CSVStr As String = _
        "SELECT " & CS基本台帳 & CS選対 & CS購読内容 & CS組織台帳 & CS世帯 & CS宣伝 & CS会社 & CS日常活動 & CS選択マーク & _
        " FROM (((((((((((((((((((" & IJ市町村コード & LJ選対 & LJ購読内容 & LJ組織台帳 & LJ世帯 & LJ宣伝 & LJ会社 & LJ日常活動 & LJ選択マーク & _
        " ORDER BY 基本台帳２.名前ID"

    Private Sub Excel出力ボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Excel出力ボタン.Click
        取り出し(ExcelStr, "Excel", ".xlsx", AddressOf Excel書き出し)
    End Sub

    Private Sub CSV出力ボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CSV出力ボタン.Click
        取り出し(CSVStr, "CSV", ".csv", AddressOf CSV書き出し)
    End Sub

    Private Sub 取り出し(ByVal SQL As String, ByVal 形式 As String, ByVal 拡張子 As String, ByVal 書き出し As Action(Of String))
        Try
            ErrorFlag = False
            Dim UpdateFlag As Boolean = True
            Dim 指定フォルダ As New System.Windows.Forms.FolderBrowserDialog
            指定フォルダ.Description = "保存するフォルダを指定してください。"
            指定フォルダ.RootFolder = System.Environment.SpecialFolder.Desktop
            指定フォルダ.ShowNewFolderButton = True

            If 指定フォルダ.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If Directory.EnumerateFileSystemEntries(指定フォルダ.SelectedPath).Any() Then
                    If UpdateFileMsg() = MessageBoxResult.Yes Then
                        UpdateFlag = True
                    Else
                        UpdateFlag = False
                    End If
                End If
                If UpdateFlag Then
                    総保存回数 = 0
                    上書き保存回数 = 0
                    保存ファイル名リスト = New List(Of String)
                    保存状態リスト = New List(Of String)
                    取り出しボタンクリック後()
                    Dim dateStr As String = Date.Now.ToString("yyyyMMdd(ddd)")

                    Using con As New OleDbConnection(ConnectionString)
                        Using da As New OleDbDataAdapter(SQL, con)
                            ' The Excel and CSV queries have different columns, so each run
                            ' fills a new table.
                            DT = New DataTable
                            da.Fill(DT)
                        End Using
                    End Using
                    ' The maximum is the last row index, so the final row shows 100%.
                    Me.PB.Maximum = DT.Rows.Count - 1

                    Dim StartFileName As String = "基本情報_" & dateStr & "_名簿活用DB" & 拡張子
                    Dim FileName As String = 指定フォルダ.SelectedPath & "\" & StartFileName

                    If File.Exists(FileName) Then
                        Try
                            書き出し(FileName)
                            保存状態リスト.Add("上書き")
                            Me.上書き保存回数 += 1
                        Catch ex As Exception
                            ErrorFlag = True
                            MessageBox.Show(FileName & vbCrLf & "同名の" & 形式 & "ファイルが開いています。" & vbCrLf & 形式 & "ファイルを閉じてから取り出してください。", "上書きエラー")
                        End Try
                    Else
                        書き出し(FileName)
                        保存状態リスト.Add("新規")
                    End If
                    保存ファイル名リスト.Add(StartFileName)
                    Me.総保存回数 += 1

                    If Not ErrorFlag Then
                        Dim w As New PreservationWindow
                        w.保存ファイル名リスト = 保存ファイル名リスト
                        w.保存状態リスト = 保存状態リスト
                        w.総保存回数 = 総保存回数
                        w.上書き保存回数 = 上書き保存回数
                        w.ShowDialog()
                    End If
                    取り出しボタンクリック前()
                End If
            End If
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
            取り出しボタンクリック前()
            ErrorFlag = True
        End Try
    End Sub

    ''' <summary>
    ''' One sheet: the column names in row 1, then every value as text.
    ''' </summary>
    Private Sub Excel書き出し(ByVal 保存先 As String)
        Dim Book As New ExcelPackage
        Dim Sheet As ExcelWorksheet = Book.Workbook.Worksheets.Add("Sheet1")
        For c As Integer = 0 To DT.Columns.Count - 1
            Sheet.Cells(1, c + 1).Value = DT.Columns(c).ColumnName
        Next c
        For r As Integer = 0 To DT.Rows.Count - 1
            進捗表示(r)
            For c As Integer = 0 To DT.Columns.Count - 1
                Sheet.Cells(r + 2, c + 1).Value = DT.Rows(r).ItemArray(c).ToString
            Next c
        Next r
        Book.SaveAs(New FileInfo(保存先))
    End Sub

    ''' <summary>
    ''' Shift-JIS, the header line first, fields joined by commas and lines ending with CRLF.
    ''' </summary>
    Private Sub CSV書き出し(ByVal 保存先 As String)
        Using sw As New StreamWriter(保存先, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            sw.Write(String.Join(",", DT.Columns.Cast(Of DataColumn).Select(Function(col) CSV項目(col.Caption))) & ControlChars.CrLf)
            For r As Integer = 0 To DT.Rows.Count - 1
                進捗表示(r)
                sw.Write(String.Join(",", DT.Rows(r).ItemArray.Select(Function(field) CSV項目(field.ToString()))) & ControlChars.CrLf)
            Next r
        End Using
    End Sub

    Private Sub 進捗表示(ByVal r As Integer)
        UIUpdate()
        Me.PB.Value = r
        Me.lblPB.Content = Math.Round(If(DT.Rows.Count = 1, 1, Me.PB.Value / (DT.Rows.Count - 1)) * 100).ToString & "%"
    End Sub

    ''' <summary>
    ''' Quotes a field as FudemameWindow does: when it holds a quote, comma, CR or LF, or starts or
    ''' ends with a space or tab, inner quotes are doubled and the field is enclosed in quotes.
    ''' </summary>
    Private Shared Function CSV項目(ByVal field As String) As String
        If field.IndexOf(""""c) > -1 OrElse field.IndexOf(","c) > -1 OrElse _
            field.IndexOf(ControlChars.Cr) > -1 OrElse field.IndexOf(ControlChars.Lf) > -1 OrElse _
            field.StartsWith(" ") OrElse field.StartsWith(ControlChars.Tab) OrElse _
            field.EndsWith(" ") OrElse field.EndsWith(ControlChars.Tab) Then
            Return """" & field.Replace("""", """""") & """"
        End If
        Return field
    End Function

    Private Sub 戻るボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles 戻るボタン.Click
        Try
            Dim w As New MainWindow
            w.DBfilePath = Me.DBfilePath
            w.Show()
            Me.Close()
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the window to idle, also after an error: the progress bar is reset to 0–100 and
    ''' hidden, and all buttons are enabled.
    ''' </summary>
    Private Sub 取り出しボタンクリック前()
        Me.PB.Value = 0
        Me.PB.Minimum = 0
        Me.PB.Maximum = 100
        Me.PB.Visibility = Windows.Visibility.Hidden
        Me.lblPB.Visibility = Windows.Visibility.Hidden
        Me.Excel出力ボタン.IsEnabled = True
        Me.CSV出力ボタン.IsEnabled = True
        Me.戻るボタン.IsEnabled = True
    End Sub

    Private Sub 取り出しボタンクリック後()
        Me.PB.Visibility = Me.Visibility
        Me.lblPB.Content = ""
        Me.lblPB.Visibility = Me.Visibility
        Me.Excel出力ボタン.IsEnabled = False
        Me.CSV出力ボタン.IsEnabled = False
        Me.戻るボタン.IsEnabled = False
    End Sub

End Class
