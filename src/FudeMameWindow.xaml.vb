Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports OfficeOpenXml

Public Class FudemameWindow

    Public ReadOnly Property ConnectionString As String
        Get
            ' Built again on every read, so a change to DBfilePath or DBPassword applies from the
            ' next connection.
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", DBfilePath, DBPassword)
        End Get
    End Property

    Public Property DBfilePath As String
    Public Property DBPassword As String = "<DB_PASSWORD>"

    ''' <summary>
    ''' These describe only the latest export: each handler resets them before writing and hands
    ''' them to PreservationWindow. 保存状態リスト gets "新規" for a new file or "上書き" for an overwrite.
    ''' </summary>
    Public Property 総保存回数 As Integer = 0
    Public Property 上書き保存回数 As Integer = 0
    Public Property 保存ファイル名リスト As New List(Of String)
    Public Property 保存状態リスト As New List(Of String)


    Private Property DS As New DataSet
    Private Property DT As New DataTable

    ''' <summary>
    ''' Set when an overwrite fails or an exception reaches a handler's Catch. While it is set, the
    ''' summary window is skipped; each export clears it at the start.
    ''' </summary>
    Private Property ErrorFlag As Boolean = False

    ''' <summary>
    ''' The query text is fixed when the window is created. Its ORDER BY on 基本台帳２.名前ID sets the row
    ''' order of every exported file.
    ''' </summary>
    Private Property SQLStr As String = _
        "SELECT " & CS筆まめ & " FROM " & _
        "(" & IJ市町村コード & LJ会社 & _
        " ORDER BY 基本台帳２.名前ID"

    Private Sub Excel出力ボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Excel出力ボタン.Click

        Try
            ErrorFlag = False
            ' Starts True, so an empty folder is exported to without any prompt.
            Dim UpdateFlag As Boolean = True
            Dim 指定フォルダ As New System.Windows.Forms.FolderBrowserDialog
            指定フォルダ.Description = "保存するフォルダを指定してください。"
            指定フォルダ.RootFolder = System.Environment.SpecialFolder.Desktop
            指定フォルダ.ShowNewFolderButton = True

            If 指定フォルダ.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' Any existing file or subfolder in the chosen folder brings up the overwrite
                ' prompt. Here, any answer other than Yes cancels the export.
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
                    Dim nowTime As Date = Date.Now
                    ' The weekday part uses the current culture, so two exports on the same day
                    ' target the same name and the second overwrites the first.
                    Dim dateStr As String = nowTime.ToString("yyyyMMdd(ddd)")
                    Dim Book As New ExcelPackage
                    Dim Sheet As ExcelWorksheet

                    Using con As New OleDbConnection(ConnectionString)
                        Using da As New OleDbDataAdapter(SQLStr, con)
                            ' Clearing first stops rows from an earlier export in this window from
                            ' piling up in the shared DT.
                            DT.Clear()
                            da.Fill(DT)
                        End Using
                    End Using

                    Sheet = Book.Workbook.Worksheets.Add("Sheet1")
                    ' Row r sets PB.Value to r, so the last row reaches Maximum exactly.
                    Me.PB.Maximum = DT.Rows.Count - 1

                    ' Cells are 1-based: row 1 holds the column names and data starts at row 2,
                    ' hence the +1 and +2 offsets.
                    For c As Integer = 0 To DT.Columns.Count - 1
                        Sheet.Cells(1, c + 1).Value = DT.Columns(c).ColumnName
                    Next c

                    For r As Integer = 0 To DT.Rows.Count - 1
                        UIUpdate()
                        Me.PB.Value = r
                        ' The percentage is Value over the last row index: with 5 rows, r = 2
                        ' gives 2 / 4 × 100 = 50%. A single row is shown directly as 100%, which
                        ' avoids dividing by zero.
                        Me.lblPB.Content = Math.Round(If(DT.Rows.Count = 1, 1, Me.PB.Value / (DT.Rows.Count - 1)) * 100).ToString & "%"
                        For c As Integer = 0 To DT.Columns.Count - 1
                            ' Every value is written as its ToString text, so numbers and dates
                            ' become strings in the sheet and DBNull becomes an empty cell.
                            Sheet.Cells(r + 2, c + 1).Value = DT.Rows(r).ItemArray(c).ToString
                        Next c
                    Next r

                    ' xlsFileName is the full path that gets written; xlsStartFileName is the bare
                    ' name recorded for the summary.
                    Dim xlsFileName As String = 指定フォルダ.SelectedPath & "\筆まめ_" & dateStr & "_名簿活用DB.xlsx"
                    Dim xlsStartFileName As String = "筆まめ_" & dateStr & "_名簿活用DB.xlsx"

                    ' Only the overwrite path catches its own save failure and reports it without
                    ' aborting. A failure while creating a new file goes to the outer Catch and
                    ' エラー時復旧.
                    If System.IO.File.Exists(xlsFileName) Then
                        Try
                            Dim fi As FileInfo = New FileInfo(xlsFileName)
                            Book.SaveAs(fi) 'ファイルが開いてる場合はエラーになる
                            保存状態リスト.Add("上書き")
                            Me.上書き保存回数 += 1
                        Catch ex As Exception
                            ' The name and total count are still recorded below, but this flag
                            ' stops the summary window from opening.
                            ErrorFlag = True
                            MessageBox.Show(xlsFileName & vbCrLf & "同名のExcelファイルが開いています。" & vbCrLf & "Excelファイルを閉じてから取り出してください。", "上書きエラー")
                        End Try
                    Else
                        Dim fi As FileInfo = New FileInfo(xlsFileName)
                        Book.SaveAs(fi)
                        保存状態リスト.Add("新規")
                    End If

                    Sheet = Nothing
                    Book = Nothing
                    保存ファイル名リスト.Add(xlsStartFileName)
                    Me.総保存回数 += 1

                    If Not ErrorFlag And UpdateFlag Then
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
            エラー時復旧()
            ErrorFlag = True
        End Try
    End Sub

    Private Sub CSV出力ボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CSV出力ボタン.Click
        Try
            ErrorFlag = False
            Dim UpdateFlag As Boolean = True
            Dim 指定フォルダ As New System.Windows.Forms.FolderBrowserDialog
            指定フォルダ.Description = "保存するフォルダを指定してください。"
            指定フォルダ.RootFolder = System.Environment.SpecialFolder.Desktop
            指定フォルダ.ShowNewFolderButton = True

            If 指定フォルダ.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If System.IO.Directory.EnumerateFileSystemEntries(指定フォルダ.SelectedPath).Any() Then
                    ' Unlike the Excel export, only an explicit No cancels; any other result
                    ' leaves UpdateFlag True and the export goes ahead.
                    Dim Result As MessageBoxResult = UpdateFileMsg()

                    If Result = MessageBoxResult.Yes Then
                        UpdateFlag = True
                    ElseIf Result = MessageBoxResult.No Then
                        UpdateFlag = False
                    End If
                End If
                If UpdateFlag Then
                    総保存回数 = 0
                    上書き保存回数 = 0
                    保存ファイル名リスト = New List(Of String)
                    保存状態リスト = New List(Of String)
                    取り出しボタンクリック後()
                    Dim nowTime As Date = Date.Now
                    Dim dateStr As String = nowTime.ToString("yyyyMMdd(ddd)")

                    Using con As New OleDbConnection(ConnectionString)
                        Using da As New OleDbDataAdapter(SQLStr, con)
                            ' CSV取り出し reads DT, so DT must be refilled here before any write.
                            DT.Clear()
                            da.Fill(DT)
                        End Using
                    End Using

                    Dim xlsFileName As String = 指定フォルダ.SelectedPath & "\筆まめ_" & dateStr & "_名簿活用DB.csv"
                    Dim xlsStartFileName As String = "筆まめ_" & dateStr & "_名簿活用DB.csv"

                    ' As in the Excel export, only an overwrite failure is caught here. Opening an
                    ' existing file for writing throws if another program holds it.
                    If System.IO.File.Exists(xlsFileName) Then
                        Try
                            CSV取り出し(xlsFileName)
                            保存状態リスト.Add("上書き")
                            Me.上書き保存回数 += 1
                        Catch ex As Exception
                            ErrorFlag = True
                            MessageBox.Show(xlsFileName & vbCrLf & "同名のCSVファイルが開いています。" & vbCrLf & "CSVファイルを閉じてから取り出してください。", "上書きエラー")
                        End Try
                    Else
                        CSV取り出し(xlsFileName)
                        保存状態リスト.Add("新規")
                    End If
                    保存ファイル名リスト.Add(xlsStartFileName)
                    Me.総保存回数 += 1

                    If Not ErrorFlag And UpdateFlag Then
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
            エラー時復旧()
            ErrorFlag = True
        End Try
    End Sub

    ''' <summary>
    ''' Writes DT as CSV: first a header line from the column captions, then one line per row, with
    ''' each line ending in CRLF.
    ''' </summary>
    Private Sub CSV取り出し(ByVal CSV保存先 As String)
        ' False truncates an existing file rather than appending to it.
        Dim sw As New System.IO.StreamWriter(CSV保存先, False, System.Text.Encoding.GetEncoding("Shift-JIS"))

        Dim ColumnCount As Integer = Me.DT.Columns.Count
        Dim LastColumnIndex As Integer = ColumnCount - 1

        '出力
        For g = 0 To ColumnCount - 1
            Dim Caption As String = Me.DT.Columns(g).Caption
            ' A value is quoted if it contains a double quote, comma, CR or LF, or if it starts or
            ' ends with a space or tab. Inner quotes are doubled, so a"b is written as "a""b".
            If Caption.IndexOf(""""c) > -1 OrElse _
                Caption.IndexOf(","c) > -1 OrElse _
                Caption.IndexOf(ControlChars.Cr) > -1 OrElse _
                Caption.IndexOf(ControlChars.Lf) > -1 OrElse _
                Caption.StartsWith(" ") OrElse Caption.StartsWith(ControlChars.Tab) OrElse _
                Caption.EndsWith(" ") OrElse Caption.EndsWith(ControlChars.Tab) Then
                If Caption.IndexOf(""""c) > -1 Then
                    Caption = Caption.Replace("""", """""")
                End If
                Caption = """" & Caption & """"
            End If

            sw.Write(Caption)

            ' A comma follows every column except the last, so lines have no trailing separator.
            If LastColumnIndex > g Then
                sw.Write(","c)
            End If
        Next
        sw.Write(ControlChars.CrLf)

        Dim r As Integer = 0
        ' Progress works as in the Excel export; r counts the rows because For Each gives no
        ' index.
        Me.PB.Maximum = Me.DT.Rows.Count - 1
        For Each Row As DataRow In Me.DT.Rows
            UIUpdate()
            Me.PB.Value = r
            Me.lblPB.Content = Math.Round(If(DT.Rows.Count = 1, 1, Me.PB.Value / (DT.Rows.Count - 1)) * 100).ToString & "%"

            For c = 0 To ColumnCount - 1
                ' ToString turns DBNull into an empty field.
                Dim field As String = Row(c).ToString()
                If field.IndexOf(""""c) > -1 OrElse _
                    field.IndexOf(","c) > -1 OrElse _
                    field.IndexOf(ControlChars.Cr) > -1 OrElse _
                    field.IndexOf(ControlChars.Lf) > -1 OrElse _
                    field.StartsWith(" ") OrElse field.StartsWith(ControlChars.Tab) OrElse _
                    field.EndsWith(" ") OrElse field.EndsWith(ControlChars.Tab) Then
                    If field.IndexOf(""""c) > -1 Then
                        field = field.Replace("""", """""")
                    End If
                    field = """" & field & """"
                End If

                sw.Write(field)

                If LastColumnIndex > c Then
                    sw.Write(","c)
                End If
            Next
            sw.Write(ControlChars.CrLf)
            r += 1
        Next
        sw.Close()
        sw = Nothing
    End Sub

    Private Sub 戻るボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles 戻るボタン.Click
        Try
            ' The new MainWindow gets the same database path and is shown before this window
            ' closes.
            Dim w As New MainWindow
            w.DBfilePath = Me.DBfilePath
            w.Show()
            Me.Close()
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try

    End Sub

    Private Sub FudeMameWindow_Closed(sender As Object, e As System.EventArgs) Handles MyBase.Closed

    End Sub

    ''' <summary>
    ''' Returns the window to idle after an export: resets PB to 0–100, hides PB and its label, and
    ''' re-enables the three buttons.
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
        ' PB and its label take the window's own Visibility, which makes them visible while the
        ' window is showing. Disabling the buttons below stops another export or navigation from
        ' starting mid-write.
        Me.PB.Visibility = Me.Visibility
        Me.lblPB.Content = ""
        Me.lblPB.Visibility = Me.Visibility

        Me.Excel出力ボタン.IsEnabled = False
        Me.CSV出力ボタン.IsEnabled = False

        Me.戻るボタン.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Restores the same idle state as 取り出しボタンクリック前. The Catch blocks call it so a failed export
    ''' doesn't leave the buttons disabled.
    ''' </summary>
    Private Sub エラー時復旧()
        Me.PB.Value = 0
        Me.PB.Minimum = 0
        Me.PB.Maximum = 100
        Me.PB.Visibility = Windows.Visibility.Hidden
        Me.lblPB.Visibility = Windows.Visibility.Hidden

        Me.Excel出力ボタン.IsEnabled = True
        Me.CSV出力ボタン.IsEnabled = True

        Me.戻るボタン.IsEnabled = True
    End Sub

End Class
