' Exports affiliation records from a password-protected Access database to Excel workbooks through
' EPPlus, either one workbook per organisation or one workbook for all records, depending on
' 分割ラジオボタン. Both paths ask for a target folder, confirm overwriting when the folder is not empty,
' fill the shared DT field from the database, write column names to row 1 and values below, then
' save and record each file's name and whether it was new or overwritten. 取り出しボタンクリック後 runs before
' writing to show progress and lock the buttons, and 取り出しボタンクリック前 or エラー時復旧 restores them
' afterwards. When no overwrite failed, the counters and lists are handed to PreservationWindow as
' a summary.
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports OfficeOpenXml
Public Class AffiliationWindow
    Property DBfilePath As String
    ''' <summary>
    ''' Rebuilt on every read from DBfilePath and DBPassword, so both must be set before a
    ''' connection is opened; it uses the Jet 4.0 OLE DB provider with a database password.
    ''' </summary>
    ReadOnly Property ConnectionString As String
        Get
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", DBfilePath, DBPassword)
        End Get
    End Property
    Property DBPassword As String = "<DB_PASSWORD>"

    ''' <summary>
    ''' Number of workbooks recorded in the current export; reset at the start of each export and
    ''' passed to PreservationWindow.
    ''' </summary>
    Property 総保存回数 As Integer = 0
    ''' <summary>
    ''' Counts only overwrites whose SaveAs succeeded, so it never exceeds 総保存回数.
    ''' </summary>
    Property 上書き保存回数 As Integer = 0
    ''' <summary>
    ''' Holds file names without the folder, while 保存状態リスト holds "上書き" or "新規" per successful save.
    ''' A failed overwrite still appends a name but no state, so the lists stay in step only while
    ''' ErrorFlag stays False, which is also the only case in which they are shown.
    ''' </summary>
    Property 保存ファイル名リスト As New List(Of String)
    Property 保存状態リスト As New List(Of String)

    ''' <summary>
    ''' The Using blocks in the export declare a local Con that shadows this property inside them.
    ''' </summary>
    Private Property Con As New OleDbConnection
    Private Property DS As New DataSet
    Private Property DT As New DataTable
    ''' <summary>
    ''' Replaced by a new adapter for each organisation in the split export; Cmd is reused for the
    ''' three list queries, with its connection pointed at the local Con.
    ''' </summary>
    Private Property DA As New OleDbDataAdapter
    ''' <summary>
    ''' Set when an overwrite fails or an exception reaches the outer Catch; it suppresses the
    ''' summary window and is cleared at the start of each click.
    ''' </summary>
    Private Property ErrorFlag As Boolean = False
    Private Property Cmd As New OleDbCommand


    Private Sub Excel出力ボタン_Click(sender As Object, e As RoutedEventArgs) Handles Excel出力ボタン.Click
        Try
            ErrorFlag = False
            Dim UpdateFlag As Boolean = True '同一フォルダにファイルがある場合の上書き確認
            ' IsChecked is a Nullable(Of Boolean), so comparing with True sends an unset state to
            ' the single-workbook export.
            If 分割ラジオボタン.IsChecked = True Then
                Dim FBD As New System.Windows.Forms.FolderBrowserDialog
                FBD.Description = "保存するフォルダを指定してください。"
                FBD.RootFolder = Environment.SpecialFolder.Desktop
                FBD.ShowNewFolderButton = True

                ' Cancelling the dialog ends the click with no change to the UI or counters.
                If FBD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                    'フォルダの中身の存在確認用
                    If Directory.EnumerateFileSystemEntries(FBD.SelectedPath).Any = True Then
                        'フォルダの中身が存在する場合、上書き保存するか処理をキャンセルし終了するか確認する
                        If UpdateFileMsg() = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        Else
                            ' Any answer other than Yes leaves UpdateFlag False, and nothing is
                            ' read or written.
                            UpdateFlag = False
                        End If
                    End If
                    If UpdateFlag = True Then
                        Dim DS1 As New DataSet '組織名リスト用データセット
                        Dim DS2 As New DataSet '組織台帳リスト用データセット
                        Dim DS3 As New DataSet '組織リスト用データセット
                        'ファイル名Listの取得
                        Dim ファイル名List As New List(Of String)
                        Dim 組織ID既存List As New List(Of Integer)
                        Dim 組織ID件数List As New List(Of Integer)
                        Dim sql As String = ""
                        Using Con As New OleDbConnection(ConnectionString)
                            Con.Open()
                            Cmd.Connection = Con
                            '組織名取得用……組織
                            Cmd.CommandText =
                                "SELECT 組織名 FROM 組織"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS1, "組織名_組織ID")

                            ' Fill ran the query once for DS1 and ExecuteReader runs it again to
                            ' build ファイル名List; Fill leaves an already opened connection open, so
                            ' the reader can use it.
                            Dim DR As OleDbDataReader = Cmd.ExecuteReader
                            While DR.Read
                                If DR.IsDBNull(0) = False Then
                                    ファイル名List.Add(ファイル名変換(DR.GetString(0), "〓"))
                                End If
                            End While
                            DR.Close()


                            '組織IDでの件数確認用……組織台帳
                            Cmd.CommandText =
                                "SELECT 組織ID " &
                                "FROM 組織台帳"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS2, "組織台帳_組織ID")

                            Dim DR2 As OleDbDataReader = Cmd.ExecuteReader
                            While DR2.Read
                                ' GetInt16 expects 組織ID to be a 16-bit integer; any other type
                                ' throws into the outer Catch.
                                If DR2.IsDBNull(0) = False Then
                                    組織ID既存List.Add(DR2.GetInt16(0))
                                End If
                            End While
                            DR2.Close()

                            '組織ID回数確認用……組織
                            Cmd.CommandText =
                                "SELECT 組織ID " &
                                "FROM 組織"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS3, "組織_組織ID")

                            ' 組織ID件数List and ファイル名List both come from 組織 and are indexed together
                            ' by K, so the two SELECTs are expected to return rows in the same
                            ' order, with no null skipped from either.
                            Dim DR3 As OleDbDataReader = Cmd.ExecuteReader
                            While DR3.Read
                                If DR3.IsDBNull(0) = False Then
                                    組織ID件数List.Add(DR3.GetInt16(0))
                                End If
                            End While
                            DR3.Close()

                            総保存回数 = 0
                            上書き保存回数 = 0
                            保存ファイル名リスト = New List(Of String)
                            保存状態リスト = New List(Of String)

                            取り出しボタンクリック後()
                            PB.Maximum = DS3.Tables(0).Rows.Count


                            Dim K As Integer = 0 '組織台帳リストのカウント用
                            ' One pass per 組織 row, each with a fresh ExcelPackage.
                            For i As Integer = 0 To DS3.Tables(0).Rows.Count - 1

                                UIUpdate()
                                PB.Value = i + 1
                                ' With 8 organisations, the third pass sets PB.Value to 3 and
                                ' shows Math.Round(37.5), which is "38%" because Math.Round rounds
                                ' halves to the even integer.
                                lblPB.Content = Math.Round(PB.Value / DS3.Tables(0).Rows.Count * 100).ToString + "%"

                                'EPPlus用
                                Dim xlPackage As New ExcelPackage
                                'PCへの書込
                                Dim 選択Excelパス As String = ""
                                Dim ファイル名 As String = ""
                                ' Only organisations whose ID appears at least once in 組織台帳 are
                                ' queried; the rest fall to the Else branch and produce no file.
                                If 組織ID既存List.Contains(組織ID件数List(K)) = True Then
                                    'いずれかの組織で所属がある場合
                                    sql =
                                        "SELECT " & CS基本台帳 & CS組織台帳 &
                                            " FROM (((" & IJ市町村コード & IJ組織台帳 &
                                            " WHERE 組織台帳.組織ID = " & 組織ID件数List(K) & " ORDER BY 基本台帳２.名前ID"
                                    ' The ID is concatenated into the SQL as an integer, keeping
                                    ' only this organisation's joined rows, sorted by 基本台帳２.名前ID.
                                    DA = New OleDbDataAdapter(sql, Con)
                                    ' DT is a shared field, so it is cleared before each fill to
                                    ' keep the previous organisation's rows out of this workbook.
                                    DT.Clear()
                                    DA.Fill(DT)

                                    If DT.Rows.Count > 0 Then
                                        'ファイル保存日時の取得
                                        Dim 保存日時 As DateTime = DateTime.Now '保存日時を取得
                                        ' ddd gives the abbreviated day name of the current
                                        ' culture, so file names depend on the machine's culture
                                        ' settings.
                                        Dim 日付 As String = 保存日時.ToString("yyyyMMdd(ddd)") '保存日時を文字列に変換・設定

                                        'Excelファイル名
                                        Dim FileName As String = FBD.SelectedPath & "\所属情報_" & 日付 & "_" & 組織ID件数List(K).ToString & "_" & ファイル名List(K)
                                        ' The path is cut to 213 characters before ".xlsx" is
                                        ' added, so it is at most 218 characters; ファイル名, shown in
                                        ' the summary, keeps the uncut text.
                                        If FileName.Length > 213 Then
                                            FileName = FileName.Remove(213)
                                        End If
                                        選択Excelパス = FileName & ".xlsx"
                                        ファイル名 = "所属情報_" & 日付 & "_" & 組織ID件数List(K).ToString & "_" & ファイル名List(K) & ".xlsx"

                                        Dim ExWs As ExcelWorksheet = xlPackage.Workbook.Worksheets.Add("Sheet1")

                                        'DTに入っているカラム数だけループし、カラム名を書き込む
                                        For i2 As Integer = 0 To DT.Columns.Count - 1
                                            ExWs.Cells(1, i2 + 1).Value = DT.Columns.Item(i2).ColumnName
                                        Next i2

                                        'DT.Rows.Count行分ループし、値を書き込む
                                        For i3 As Integer = 0 To DT.Rows.Count - 1
                                            'DT.Columns.Count列分ループし、書き込み
                                            For i4 As Integer = 0 To DT.Columns.Count - 1
                                                ' Every value is written as text through ToString,
                                                ' so numbers arrive in Excel as strings and DBNull
                                                ' becomes an empty string. Headers occupy row 1, so
                                                ' data starts at row 2; EPPlus cells are 1-based.
                                                ExWs.Cells(i3 + 2, i4 + 1).Value = DT.Rows(i3).ItemArray(i4).ToString
                                            Next i4
                                        Next i3
                                        ExWs = Nothing
                                    End If
                                    DT.Clear()
                                    ' The organisation's query returned no rows, so there is no
                                    ' sheet and no path, and no file is saved.
                                    If 選択Excelパス = "" Then GoTo 次の組織

                                    '事前に同名のファイルが存在するか確認し、存在する場合上書き保存し、しない場合新規保存する
                                    If File.Exists(選択Excelパス) = True Then
                                        '上書き保存
                                        Try
                                            Dim xlFinfo As New FileInfo(選択Excelパス)
                                            ' SaveAs over an existing file fails while Excel holds
                                            ' it open; the Catch reports this, sets ErrorFlag, and
                                            ' the loop moves on to the next organisation.
                                            xlPackage.SaveAs(xlFinfo)
                                            保存状態リスト.Add("上書き")
                                            上書き保存回数 += 1
                                        Catch ex As System.Exception
                                            ErrorFlag = True
                                            MessageBox.Show(選択Excelパス + vbCrLf + "同名のExcelファイルが開いています。" + vbCrLf + "Excelファイルを閉じてから取り出してください。", "上書きエラー")
                                        End Try
                                    Else
                                        '新規保存
                                        Dim xlFinfo As New FileInfo(選択Excelパス)
                                        ' A failure here is not caught locally and ends the whole
                                        ' export through the outer Catch.
                                        xlPackage.SaveAs(xlFinfo)
                                        保存状態リスト.Add("新規")
                                    End If
                                    xlPackage = Nothing
                                    保存ファイル名リスト.Add(ファイル名)
                                    総保存回数 += 1
                                Else
                                    'すべての組織で所属がない場合何も保存しない
                                    xlPackage = Nothing
                                End If
次の組織:
                                ' K advances on every path, including the jump for an empty
                                ' result, so it always equals i.
                                K += 1 '組織台帳リストのカウント用
                            Next

                            ' ShowDialog blocks, so the UI restore below runs only after the
                            ' summary is closed.
                            If ErrorFlag = False And UpdateFlag = True Then
                                Dim PW As New PreservationWindow
                                PW.保存ファイル名リスト = 保存ファイル名リスト
                                PW.保存状態リスト = 保存状態リスト
                                PW.総保存回数 = 総保存回数
                                PW.上書き保存回数 = 上書き保存回数
                                PW.ShowDialog()
                            End If

                            取り出しボタンクリック前()
                        End Using
                    End If
                End If

            Else
                ' Single-workbook export: the same folder check, then one query without a WHERE
                ' clause covering all records.
                Dim FBD As New System.Windows.Forms.FolderBrowserDialog
                FBD.Description = "保存するフォルダを指定してください。"
                FBD.RootFolder = Environment.SpecialFolder.Desktop
                FBD.ShowNewFolderButton = True

                If FBD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                    'フォルダの中身の存在確認用
                    If Directory.EnumerateFileSystemEntries(FBD.SelectedPath).Any = True Then
                        'フォルダの中身が存在する場合、上書き保存するか処理をキャンセルし終了するか確認する
                        If UpdateFileMsg() = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        Else
                            UpdateFlag = False
                        End If
                    End If
                    If UpdateFlag = True Then

                        '保存日時の取得
                        Dim 保存日時 As DateTime = DateTime.Now '保存日時を取得
                        ' Taken once, before the query, and used for the only file name.
                        Dim 日付 As String = 保存日時.ToString("yyyyMMdd(ddd)") '保存日時を文字列に変換・設定

                        Dim 選択Excelパス As String
                        Dim xlPackage As New ExcelPackage

                        総保存回数 = 0
                        上書き保存回数 = 0
                        保存ファイル名リスト = New List(Of String)
                        保存状態リスト = New List(Of String)

                        取り出しボタンクリック後()

                        'DBへの接続
                        'データテーブルからデータ取得
                        'PCへの書込
                        Using Con As OleDbConnection = New OleDbConnection(ConnectionString)
                            ' This local DA shadows the DA property and is disposed once DT is
                            ' filled.
                            Using DA As OleDbDataAdapter = New OleDbDataAdapter(
                                            "SELECT " & CS基本台帳 & CS組織台帳 &
                                                " FROM (((" & IJ市町村コード & IJ組織台帳 &
                                                " ORDER BY 基本台帳２.名前ID",
                                               Con)
                                DT.Clear()
                                DA.Fill(DT)
                            End Using

                        End Using

                        '   Excel用
                        Dim ExWs As ExcelWorksheet = xlPackage.Workbook.Worksheets.Add("Sheet1")

                        ' Maximum is Rows.Count - 1 because PB.Value starts at J = 0.
                        PB.Maximum = DT.Rows.Count - 1

                        'DTに入っているカラム数だけループし、カラム名を書き込む
                        For K As Integer = 0 To DT.Columns.Count - 1
                            ExWs.Cells(1, K + 1).Value = DT.Columns.Item(K).ColumnName
                        Next

                        'DT.Rows.Count行分ループし、値を書き込む
                        For J As Integer = 0 To DT.Rows.Count - 1
                            UIUpdate()
                            PB.Value = J
                            ' With one row, Rows.Count - 1 is 0, so the ratio is fixed at 1
                            ' instead of dividing by zero; with 5 rows, J = 2 gives 2 / 4 = 0.5,
                            ' shown as "50%".
                            lblPB.Content = Math.Round(If(DT.Rows.Count = 1, 1, PB.Value / (DT.Rows.Count - 1)) * 100).ToString + "%"

                            'DT.Columns.Count列分ループし、書き込み
                            For I As Integer = 0 To DT.Columns.Count - 1
                                ExWs.Cells(J + 2, I + 1).Value = DT.Rows(J).ItemArray(I).ToString
                            Next
                        Next
                        '   Excel用
                        選択Excelパス = FBD.SelectedPath & "\所属情報_" & 日付 & "_名簿活用DB.xlsx"
                        ' The name carries only the date and a fixed suffix, so a second export on
                        ' the same day targets the same file and takes the overwrite path.
                        Dim ファイル名 As String = "所属情報_" & 日付 & "_名簿活用DB.xlsx"
                        '  事前に同名のファイルが存在するか確認し、存在する場合上書き保存し、しない場合新規保存する
                        If File.Exists(選択Excelパス) Then
                            Try
                                Dim xlFinfo As New FileInfo(選択Excelパス)
                                xlPackage.SaveAs(xlFinfo)
                                保存状態リスト.Add("上書き")
                                上書き保存回数 += 1
                            Catch ex As System.Exception
                                ErrorFlag = True
                                MessageBox.Show(選択Excelパス + vbCrLf + "同名のExcelファイルが開いています。" + vbCrLf + "Excelファイルを閉じてから取り出してください。", "上書きエラー")
                            End Try
                        Else
                            Dim xlFinfo As New FileInfo(選択Excelパス)
                            xlPackage.SaveAs(xlFinfo)
                            保存状態リスト.Add("新規")
                        End If
                        ExWs = Nothing
                        xlPackage = Nothing
                        保存ファイル名リスト.Add(ファイル名)
                        総保存回数 += 1

                        ' UpdateFlag is True inside this branch, so ErrorFlag alone decides
                        ' whether the summary opens.
                        If ErrorFlag = False And UpdateFlag = True Then
                            Dim PW As New PreservationWindow
                            PW.保存ファイル名リスト = 保存ファイル名リスト
                            PW.保存状態リスト = 保存状態リスト
                            PW.総保存回数 = 総保存回数
                            PW.上書き保存回数 = 上書き保存回数
                            PW.ShowDialog()
                        End If
                    End If

                    取り出しボタンクリック前()

                End If
            End If
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
            エラー時復旧()
            ' Set after エラー時復旧 has re-enabled the buttons and hidden the progress bar.
            ErrorFlag = True
        End Try
    End Sub

    Private Sub 戻るボタン_Click(sender As Object, e As RoutedEventArgs) Handles 戻るボタン.Click
        Try
            ' MainWindow receives the same database path and is shown before this window closes,
            ' so an application window stays open throughout.
            Dim MW As New MainWindow
            MW.DBfilePath = DBfilePath
            MW.Show()
            Me.Close()
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the idle state: progress reset to 0 over a 0 to 100 range and hidden, and both
    ''' buttons enabled again.
    ''' </summary>
    Private Sub 取り出しボタンクリック前()
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Visibility.Hidden
        lblPB.Visibility = Visibility.Hidden
        Excel出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True
    End Sub
    Private Sub 取り出しボタンクリック後()
        ' PB and lblPB take the window's own Visibility, which is Visible while the window is
        ' shown.
        PB.Visibility = Me.Visibility
        lblPB.Content = ""
        lblPB.Visibility = Me.Visibility
        ' Disabling both buttons keeps a second export or navigation from starting while this
        ' export runs.
        Excel出力ボタン.IsEnabled = False
        戻るボタン.IsEnabled = False
    End Sub
    ''' <summary>
    ''' The same reset as 取り出しボタンクリック前, called from the outer Catch so a failed export does not
    ''' leave the buttons disabled.
    ''' </summary>
    Private Sub エラー時復旧()
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Visibility.Hidden
        lblPB.Visibility = Visibility.Hidden
        Excel出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True
    End Sub
End Class
