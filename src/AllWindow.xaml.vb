' Exports the tables of a password-protected Jet database to Excel, CSV or Access files in a
' folder the user picks, then shows a summary of what was saved. The window opens the shared
' connection Con when it loads, and every export click first calls テーブル定義 to fill the paired
' SELECT文 and テーブル名 arrays. Each export loops over indexes 0 to 20, fills the shared DT through
' DA, writes that table out and replaces DT before the next table. The counters and the two lists
' record each save and are passed to PreservationWindow. 取り出しボタンクリック後 disables the controls during
' a run; 取り出しボタンクリック前 or エラー時復旧 enables them again.
Imports System.Windows
Imports System.Data.OleDb
Imports System.IO
Imports OfficeOpenXml
Imports Data_Retrieval_Tool.DRTClass

''' <summary>
''' One window for all three bulk exports. The export handlers keep their progress in fields, not
''' locals, so the order of calls to テーブル定義, DA.Fill and the DT reset matters.
''' </summary>
Class AllWindow

    ''' <summary>
    ''' Path of the source database; it goes into ConnectionString and is handed back to MainWindow
    ''' by 戻るボタン_Click.
    ''' </summary>
    Public Property DBfilePath As String
    ''' <summary>
    ''' Jet database password, used both by ConnectionString and by the separate source connection
    ''' in Access取り出し.
    ''' </summary>
    Public Property DBPassword As String = "<DB_PASSWORD>"

    ''' <summary>
    ''' Number of files saved in the current run; each export handler resets it to 0 before starting
    ''' and copies it to PreservationWindow.
    ''' </summary>
    Public Property 総保存回数 As Integer = 0
    Public Property 上書き保存回数 As Integer = 0
    ''' <summary>
    ''' Output file names in save order. A new list is created per run, so PreservationWindow keeps
    ''' the list it was given even after a later run starts.
    ''' </summary>
    Public Property 保存ファイル名リスト As New List(Of String)
    ''' <summary>
    ''' One entry per successful save, "新規" for a new file or "上書き" for an overwrite; a save that
    ''' fails adds no entry here.
    ''' </summary>
    Public Property 保存状態リスト As New List(Of String)

    'DBとの通信用の変数
    Private Property DS As New DataSet
    ''' <summary>
    ''' Working table shared by every export. DA.Fill adds to whatever DT already holds, so it must
    ''' be a fresh DataTable before each table is loaded, or the rows and columns of two tables end
    ''' up mixed.
    ''' </summary>
    Private Property DT As New DataTable
    ''' <summary>
    ''' Adapter replaced per table by the Excel and CSV exports; Access取り出し reuses it and swaps only
    ''' its SelectCommand.
    ''' </summary>
    Private Property DA As New OleDbDataAdapter
    Private Property Con As New OleDbConnection
    Private Property Cmd As New OleDbCommand
    ''' <summary>
    ''' Declared with 22 slots, but only indexes 0 to 20 are filled and read; index i here pairs
    ''' with テーブル名(i).
    ''' </summary>
    Private SELECT文(21) As String
    Private テーブル名(21) As String
    ''' <summary>
    ''' Set when an overwrite fails or an exception reaches a handler's outer Catch; while it is
    ''' True the run's PreservationWindow summary is skipped.
    ''' </summary>
    Private Property ErrorFlag As Boolean = False

    Public ReadOnly Property ConnectionString As String
        Get
            ' Jet 4.0 OLE DB string with the database password, built from the two properties each
            ' time it is read, so it must be read after DBfilePath is set.
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", DBfilePath, DBPassword)
        End Get
    End Property

    ''' <summary>
    ''' Opens the shared connection once for the life of the window. The Excel and CSV exports build
    ''' their adapters on Con, and AllWindow_Closed closes it.
    ''' </summary>
    Private Sub AllWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            'データベースを開く
            Con.ConnectionString = ConnectionString
            ' If opening fails, the error is logged and shown, and Con stays closed; the window
            ' still appears.
            Con.Open()
            Cmd.Connection = Con
        Catch ex As Exception
            'エラーログ
            ログ出力(ex)

            エラー表示(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills both arrays again on every export click. Access取り出し overwrites each テーブル名 entry with
    ''' an INSERT statement, so calling this before each run restores the plain table names.
    ''' </summary>
    Private Sub テーブル定義()
        ' Indexes 0 to 19 read whole tables ordered by their key column, so the export writes rows
        ' in a fixed order.
        SELECT文(0) = "SELECT * FROM 選対 ORDER BY 選対ＩＤ"
        SELECT文(1) = "SELECT * FROM 購読内容 ORDER BY 名前ＩＤ"
        SELECT文(2) = "SELECT * FROM 組織台帳 ORDER BY 組織台帳ＩＤ"
        SELECT文(3) = "SELECT * FROM 世帯 ORDER BY 名前ＩＤ"
        SELECT文(4) = "SELECT * FROM 宣伝 ORDER BY 名前ＩＤ"
        SELECT文(5) = "SELECT * FROM 会社インデックス ORDER BY 名前ＩＤ"
        SELECT文(6) = "SELECT * FROM 日常活動 ORDER BY 名前ＩＤ"
        SELECT文(7) = "SELECT * FROM 続柄 ORDER BY 続柄ＩＤ"
        SELECT文(8) = "SELECT * FROM 市町村コード ORDER BY コード"
        SELECT文(9) = "SELECT * FROM 対話反応 ORDER BY 記号"
        SELECT文(10) = "SELECT * FROM 会計年度 ORDER BY 会計ＩＤ"
        SELECT文(11) = "SELECT * FROM 支持内容 ORDER BY 支持ＩＤ"
        SELECT文(12) = "SELECT * FROM 候補者 ORDER BY 候補者ＩＤ"
        SELECT文(13) = "SELECT * FROM 対話区分 ORDER BY 対話区分"
        SELECT文(14) = "SELECT * FROM 購読区分 ORDER BY 購読区分"
        SELECT文(15) = "SELECT * FROM 紙誌 ORDER BY 機関紙ＩＤ"
        SELECT文(16) = "SELECT * FROM 組織 ORDER BY 組織ＩＤ"
        SELECT文(17) = "SELECT * FROM 選挙名 ORDER BY 選挙ＩＤ"
        SELECT文(18) = "SELECT * FROM 期間集計 ORDER BY 選対ＩＤ"
        SELECT文(19) = "SELECT * FROM 選択マーク ORDER BY 名前ＩＤ"

        ' Index 20 joins 基本台帳２ to 市町村コード, so a row whose 市町村コード matches no code is left out. 住所1
        ' joins prefecture, municipality and 町域M, then Switch adds 町域S followed by "-" only when
        ' 番地 is also present: 町域S "3" with 番地 "12" gives "…3-12", and with 番地 null gives "…3".
        ' When 町域S is null, Switch returns null and Jet's & treats it as empty. The AS names
        ' become the column names of the export.
        SELECT文(20) = "SELECT [基本台帳２.名前ＩＤ] AS [名前ID], [基本台帳２.名前] AS [名前], [基本台帳２.名前読み] AS [名前読み], [基本台帳２.市町村コード] AS [市町村コード], [基本台帳２.〒] AS [〒], " & vbCrLf & "[市町村コード.都道府県] & [市町村コード.郡市区町村] & [基本台帳２.町域M] & Switch([基本台帳２.町域S] IS NOT NULL AND [基本台帳２.番地] IS NOT NULL, [基本台帳２.町域S] & '-', " & vbCrLf & "[基本台帳２.町域S] IS NOT NULL AND [基本台帳２.番地] IS NULL, [基本台帳２.町域S]) & [基本台帳２.番地] AS [住所1], [基本台帳２.住所2M] & [基本台帳２.住所2S] & [基本台帳２.住所3] AS [住所2], " & vbCrLf & "[基本台帳２.作成日] AS [作成日], [基本台帳２.更新日] AS [更新日], [基本台帳２.性別] AS [性別], [基本台帳２.生年月日] AS [生年月日], [基本台帳２.年齢] AS [年齢], [基本台帳２.TEL] AS [TEL], " & vbCrLf & "[基本台帳２.FAX] AS [FAX], [基本台帳２.携帯電話] AS [携帯電話], [基本台帳２.e-mail] AS [e_mail], [基本台帳２.職業] AS [職業], [基本台帳２.つながり] AS [つながり], [基本台帳２.郵送禁止者] AS [郵送禁止者], " & vbCrLf & "[基本台帳２.家族フラグ] AS [家族フラグ], [基本台帳２.家族名] AS [家族名], [基本台帳２.MapCode] AS [MapCode], [基本台帳２.基礎] AS [基礎], [基本台帳２.支部名] AS [支部名], " & vbCrLf & "[基本台帳２.印刷禁止フラグ] AS [印刷禁止フラグ], [基本台帳２.備考] AS [備考] FROM 基本台帳２ INNER JOIN 市町村コード ON 基本台帳２.市町村コード = 市町村コード.コード ORDER BY 名前ＩＤ"
        テーブル名(0) = "選対"
        テーブル名(1) = "購読内容"
        テーブル名(2) = "組織台帳"
        テーブル名(3) = "世帯"
        テーブル名(4) = "宣伝"
        テーブル名(5) = "会社インデックス"
        テーブル名(6) = "日常活動"
        テーブル名(7) = "続柄"
        テーブル名(8) = "市町村コード"
        テーブル名(9) = "対話反応"
        テーブル名(10) = "会計年度"
        テーブル名(11) = "支持内容"
        テーブル名(12) = "候補者"
        テーブル名(13) = "対話区分"
        テーブル名(14) = "購読区分"
        テーブル名(15) = "紙誌"
        テーブル名(16) = "組織"
        テーブル名(17) = "選挙名"
        テーブル名(18) = "期間集計"
        テーブル名(19) = "選択マーク"
        テーブル名(20) = "基本台帳"
    End Sub

#Region "Excel一括出力ボタンを押した時の動作"
    ''' <summary>
    ''' Writes the tables to Excel, either as one workbook with a sheet per table or as one workbook
    ''' per table, depending on the radio buttons.
    ''' </summary>
    Private Sub Excel一括出力ボタン_Click(sender As Object, e As RoutedEventArgs) Handles Excel一括出力ボタン.Click

        Try
            ' Cleared at the start so a failure in an earlier run does not hide this run's
            ' summary.
            ErrorFlag = False
            ' テーブル定義
            テーブル定義()

            Dim UpdateFlag As Boolean = True
            ' One-file mode: every table goes into a single workbook named after today's date.
            If 一つのファイルラジオボタン.IsChecked Then
                Dim FBD As New System.Windows.Forms.FolderBrowserDialog
                FBD.Description = "保存するフォルダを指定してください。"
                FBD.RootFolder = Environment.SpecialFolder.Desktop
                FBD.ShowNewFolderButton = True

                If FBD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' The overwrite question is asked only when the chosen folder already has any
                    ' file or subfolder; an empty folder goes straight to the export.
                    If IO.Directory.EnumerateFileSystemEntries(FBD.SelectedPath).Any Then
                        ' In this mode, any answer other than Yes cancels the export.
                        If DRTClass.UpdateFileMsg() = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        Else
                            UpdateFlag = False
                        End If
                    End If
                    ' Counters and lists start empty, so the summary shows only this run.
                    If UpdateFlag Then
                        総保存回数 = 0
                        上書き保存回数 = 0
                        保存ファイル名リスト = New List(Of String)
                        保存状態リスト = New List(Of String)

                        'ボタンの無効化
                        取り出しボタンクリック後()
                        '日付の設定
                        Dim day As Date = Date.Now
                        ' Eight digits of date, then the abbreviated day name in parentheses,
                        ' written in the current culture; it prefixes every output file name.
                        Dim 日付 As String = day.ToString("yyyyMMdd(ddd)")
                        ' Built in memory; nothing is written to disk until SaveAs after all 21
                        ' sheets are filled.
                        Dim ExcelBook As New ExcelPackage

                        ' With a maximum of 20 and values 0 to 20, i=3 gives 3/20*100 = "15%", and
                        ' the last table shows "100%".
                        PB.Maximum = 20
                        Dim 保存先ファイルパス As String
                        Dim 保存先ファイル名 As String
                        ' The loop runs 21 times, once per index filled by テーブル定義.
                        For i As Integer = 0 To 20
                            UIUpdate()
                            PB.Value = i
                            ' Set before the table loads, so the percentage shows tables started,
                            ' not tables finished.
                            lblPB.Content = (Math.Round(PB.Value / 20 * 100)).ToString & "%"
                            ' コマンドオブジェクト生成
                            DA = New OleDbDataAdapter(SELECT文(i), Con)
                            ' データテーブルにデータをセット
                            DA.Fill(DT)
                            ' The sheet is named after the table; the header row goes in row 1 and
                            ' data starts in row 2.
                            Dim workSheet As ExcelWorksheet = ExcelBook.Workbook.Worksheets.Add(テーブル名(i))
                            For DTColumn As Integer = 0 To DT.Columns.Count - 1
                                workSheet.Cells(1, DTColumn + 1).Value = DT.Columns.Item(DTColumn).ColumnName
                            Next
                            For DTRow As Integer = 0 To DT.Rows.Count - 1
                                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                                    ' Every value is written as text through ToString, so a null
                                    ' becomes an empty cell and numbers and dates lose their type
                                    ' in the workbook.
                                    workSheet.Cells(DTRow + 2, DTColumn + 1).Value = DT.Rows(DTRow).ItemArray(DTColumn).ToString
                                Next
                            Next
                            workSheet = Nothing
                            ' Reset before the next Fill, so the next sheet gets only its own
                            ' table.
                            DT = New DataTable
                        Next
                        保存先ファイルパス = FBD.SelectedPath & "\" & 日付 & "_名簿活用DB.xlsx"
                        保存先ファイル名 = 日付 & "_名簿活用DB.xlsx"
                        ' Only the overwrite case is guarded: a locked file sets ErrorFlag and
                        ' shows a message. A failure when saving a new file goes to the outer
                        ' Catch.
                        If IO.File.Exists(保存先ファイルパス) Then
                            Dim WBFI As FileInfo
                            Try
                                WBFI = New FileInfo(保存先ファイルパス)
                                ' SaveAs replaces the existing file; if it throws, no status is
                                ' added, yet the name and total below are still recorded.
                                ExcelBook.SaveAs(WBFI)
                                保存状態リスト.Add("上書き")
                                上書き保存回数 += 1
                            Catch ex As Exception
                                ErrorFlag = True
                                ' The message reports that a file of the same name is open,
                                ' whatever the actual cause of the failure.
                                MessageBox.Show(保存先ファイルパス & vbCrLf & "同名のExcelファイルが開いています。" & vbCrLf & "Excelファイルを閉じてから取り出してください。", "上書きエラー")
                            End Try
                        Else
                            Dim WBFI As New FileInfo(保存先ファイルパス)
                            ExcelBook.SaveAs(WBFI)
                            保存状態リスト.Add("新規")
                        End If
                        ''メモリの解放
                        ExcelBook = Nothing

                        保存ファイル名リスト.Add(保存先ファイル名)
                        総保存回数 += 1
                        ' The summary appears only when no save failed; UpdateFlag is always True
                        ' inside this branch.
                        If Not ErrorFlag And UpdateFlag Then
                            Dim PreW As New PreservationWindow
                            PreW.保存ファイル名リスト = 保存ファイル名リスト
                            PreW.保存状態リスト = 保存状態リスト
                            PreW.総保存回数 = 総保存回数
                            PreW.上書き保存回数 = 上書き保存回数
                            PreW.ShowDialog()
                        End If
                        'ボタンの無効化の解除
                        取り出しボタンクリック前()
                    End If
                End If
            Else
                ' Per-file mode: one workbook per table, each named with the date and the table
                ' name.
                Dim FBD As New System.Windows.Forms.FolderBrowserDialog
                FBD.Description = "保存するフォルダを指定してください。"
                FBD.RootFolder = Environment.SpecialFolder.Desktop
                FBD.ShowNewFolderButton = True

                If FBD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    If IO.Directory.EnumerateFileSystemEntries(FBD.SelectedPath).Any Then
                        ' Only Yes or No change UpdateFlag, so any other result leaves it True and
                        ' the export goes ahead.
                        Dim result As MessageBoxResult = DRTClass.UpdateFileMsg()
                        If result = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        ElseIf result = MessageBoxResult.No Then
                            UpdateFlag = False
                        End If
                    End If

                    ' From here on the code runs like the one-file mode, but each table is saved
                    ' within the loop.
                    If UpdateFlag Then
                        '保存状態保持用変数の宣言
                        総保存回数 = 0
                        上書き保存回数 = 0
                        保存ファイル名リスト = New List(Of String)
                        保存状態リスト = New List(Of String)

                        'ボタンの無効化
                        取り出しボタンクリック後()

                        PB.Maximum = 20
                        ' Each pass loads one table, builds its own workbook, saves it and records
                        ' the result before the next table.
                        For i As Integer = 0 To 20
                            UIUpdate()
                            PB.Value = i
                            lblPB.Content = (Math.Round(PB.Value / 20 * 100)).ToString & "%"
                            ' A new package per table means each file holds a single sheet named
                            ' "Sheet1".
                            Dim ExcelBook As New ExcelPackage
                            Dim 保存先ファイルパス As String = ""
                            Dim 保存先ファイル名 As String = ""
                            ' コマンドオブジェクト生成
                            DA = New OleDbDataAdapter(SELECT文(i), Con)
                            ' データテーブルにデータをセット
                            DA.Fill(DT)
                            '日付の設定
                            Dim day As Date = Date.Now
                            ' Computed inside the loop, so a run that crosses midnight gives later
                            ' files a new date prefix.
                            Dim 日付 As String = day.ToString("yyyyMMdd(ddd)")
                            保存先ファイルパス = FBD.SelectedPath & "\" & 日付 & "_" & テーブル名(i) & ".xlsx"
                            保存先ファイル名 = 日付 & "_" & テーブル名(i) & ".xlsx"
                            ' Same cell layout as the one-file mode: headers in row 1, text values
                            ' from row 2.
                            Dim workSheet As ExcelWorksheet = ExcelBook.Workbook.Worksheets.Add("Sheet1")
                            For DTColumn As Integer = 0 To DT.Columns.Count - 1
                                workSheet.Cells(1, DTColumn + 1).Value = DT.Columns.Item(DTColumn).ColumnName
                            Next
                            For DTRow As Integer = 0 To DT.Rows.Count - 1
                                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                                    workSheet.Cells(DTRow + 2, DTColumn + 1).Value = DT.Rows(DTRow).ItemArray(DTColumn).ToString
                                Next
                            Next

                            ' A locked existing file fails only that table; the loop goes on with
                            ' the rest, and ErrorFlag suppresses the summary at the end.
                            If IO.File.Exists(保存先ファイルパス) Then
                                Dim WBFI As FileInfo
                                Try
                                    WBFI = New FileInfo(保存先ファイルパス)
                                    ExcelBook.SaveAs(WBFI)
                                    保存状態リスト.Add("上書き")
                                    上書き保存回数 += 1
                                Catch ex As Exception
                                    ErrorFlag = True
                                    MessageBox.Show(保存先ファイルパス & vbCrLf & "同名のExcelファイルが開いています。" & vbCrLf & "Excelファイルを閉じてから取り出してください。", "上書きエラー")
                                End Try
                            Else
                                Dim WBFI As New FileInfo(保存先ファイルパス)
                                ExcelBook.SaveAs(WBFI)
                                保存状態リスト.Add("新規")
                            End If

                            ''メモリの解放
                            workSheet = Nothing
                            ExcelBook = Nothing

                            ' Must happen before the next pass's Fill; a table that failed partway
                            ' is cleared by エラー時復旧 instead.
                            DT = New DataTable
                            保存ファイル名リスト.Add(保存先ファイル名)
                            総保存回数 += 1
                        Next
                        ' Runs after all 21 tables, so any single failed overwrite hides the
                        ' summary for the whole run.
                        If Not ErrorFlag And UpdateFlag Then
                            Dim PreW As New PreservationWindow
                            PreW.保存ファイル名リスト = 保存ファイル名リスト
                            PreW.保存状態リスト = 保存状態リスト
                            PreW.総保存回数 = 総保存回数
                            PreW.上書き保存回数 = 上書き保存回数
                            PreW.ShowDialog()
                        End If
                        'ボタンの無効化の解除
                        取り出しボタンクリック前()
                    End If
                End If
            End If
        Catch ex As Exception
            'エラーログ
            ログ出力(ex)
            エラー表示(ex)

            エラー時復旧()
            ErrorFlag = True
        End Try

    End Sub
#End Region

#Region "CSV一括出力ボタンを押した時の動作"
    ''' <summary>
    ''' Writes one CSV file per table, named with the date and table name, in the chosen folder.
    ''' </summary>
    Private Sub CSV一括出力ボタン_Click(sender As Object, e As RoutedEventArgs) Handles CSV一括出力ボタン.Click
        Try
            ErrorFlag = False
            ' テーブル定義
            テーブル定義()

            ' Stays True when the folder is empty; only a Yes or No answer to the overwrite
            ' question changes it.
            Dim UpdateFlag As Boolean = True

            Dim FBD As New System.Windows.Forms.FolderBrowserDialog
            FBD.Description = "保存するフォルダを指定してください。"
            FBD.RootFolder = Environment.SpecialFolder.Desktop
            FBD.ShowNewFolderButton = True

            If FBD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If IO.Directory.EnumerateFileSystemEntries(FBD.SelectedPath).Any Then
                    ' As in per-file Excel, an answer other than Yes or No leaves UpdateFlag True.
                    Dim result As MessageBoxResult = DRTClass.UpdateFileMsg()
                    If result = MessageBoxResult.Yes Then
                        UpdateFlag = True
                    ElseIf result = MessageBoxResult.No Then
                        UpdateFlag = False
                    End If
                End If

                If UpdateFlag Then
                    '保存状態保持用変数の宣言
                    総保存回数 = 0
                    上書き保存回数 = 0
                    保存ファイル名リスト = New List(Of String)
                    保存状態リスト = New List(Of String)

                    'ボタンの無効化
                    取り出しボタンクリック後()
                    PB.Maximum = 20
                    ' Each pass fills DT from Con and then hands it to CSV取り出し, which writes the
                    ' file and resets DT.
                    For i As Integer = 0 To 20
                        UIUpdate()
                        PB.Value = i
                        lblPB.Content = (Math.Round(PB.Value / 20 * 100)).ToString & "%"
                        ' コマンドオブジェクト生成
                        DA = New OleDbDataAdapter(SELECT文(i), Con)
                        ' データテーブルにデータをセット
                        DA.Fill(DT)

                        '日付の設定
                        Dim day As Date = Date.Now
                        ' Same date prefix as the Excel export, taken again on each pass.
                        Dim 日付 As String = day.ToString("yyyyMMdd(ddd)")
                        Dim 保存先ファイルパス As String = ""
                        Dim 保存先ファイル名 As String = ""
                        保存先ファイルパス = FBD.SelectedPath & "\" & 日付 & "_" & テーブル名(i) & ".csv"
                        保存先ファイル名 = 日付 & "_" & テーブル名(i) & ".csv"

                        ' Only an overwrite is caught here; an error while writing a new file goes
                        ' to the outer Catch, which logs it and restores the buttons.
                        If IO.File.Exists(保存先ファイルパス) Then
                            Try
                                CSV取り出し(保存先ファイルパス)
                                保存状態リスト.Add("上書き")
                                上書き保存回数 += 1
                            Catch ex As Exception
                                ErrorFlag = True
                                ' CSV取り出し did not reach its reset, so DT is replaced here before
                                ' the next table's Fill.
                                DT = New DataTable
                                MessageBox.Show(保存先ファイルパス & vbCrLf & "同名のCSVファイルが開いています。" & vbCrLf & "CSVファイルを閉じてから取り出してください。", "上書きエラー")
                            End Try
                        Else
                            ' CSV取り出し reads DT and replaces it before returning, so the next pass
                            ' starts with an empty table.
                            CSV取り出し(保存先ファイルパス)
                            保存状態リスト.Add("新規")
                        End If

                        保存ファイル名リスト.Add(保存先ファイル名)
                        総保存回数 += 1
                    Next
                    ' Shown only when every file was written.
                    If Not ErrorFlag And UpdateFlag Then
                        Dim PreW As New PreservationWindow
                        PreW.保存ファイル名リスト = 保存ファイル名リスト
                        PreW.保存状態リスト = 保存状態リスト
                        PreW.総保存回数 = 総保存回数
                        PreW.上書き保存回数 = 上書き保存回数
                        PreW.ShowDialog()
                    End If
                    取り出しボタンクリック前()
                End If
            End If
        Catch ex As Exception
            'エラーログ
            ログ出力(ex)
            エラー表示(ex)

            エラー時復旧()
            ErrorFlag = True
        End Try
    End Sub

    'CSV取り出し
    '------------------------------------------------------------
    '　概要：CSVとして取り出すプログラム
    '各セルを「"」でくくり、「"」がある場合は「""」に変換し、「,」を区切りとする
    '------------------------------------------------------------
    '　第一引数：CSVの保存先パス
    '　戻り値　：なし
    Private Sub CSV取り出し(ByVal CSV保存先 As String)
        ' Overwrites the target (append is False) and encodes with Shift-JIS. Every field goes
        ' through the quoting test below: a"b becomes "a""b", " x" becomes " x" in quotes, and
        ' plain text stays bare.
        Dim SW As New StreamWriter(CSV保存先, False, System.Text.Encoding.GetEncoding("Shift-JIS"))

        ' lastColIndex lets the loops put a comma after every column except the last; with three
        ' columns, commas follow indexes 0 and 1.
        Dim colCount As Integer = DT.Columns.Count
        Dim lastColIndex As Integer = colCount - 1
        Dim row As DataRow

        'ヘッダを書き込む
        For i As Integer = 0 To colCount - 1
            'ヘッダー項目のフィールド名を取得
            Dim field As String = DT.Columns.Item(i).Caption
            'フィールド内の「"」を「""」にする
            If field.IndexOf(""""c) > -1 OrElse _
                field.IndexOf(","c) > -1 OrElse _
                field.IndexOf(ControlChars.Cr) > -1 OrElse _
                field.IndexOf(ControlChars.Lf) > -1 OrElse _
                field.StartsWith(" ") OrElse _
                field.StartsWith(ControlChars.Tab) OrElse _
                field.EndsWith(" ") OrElse _
                field.EndsWith(ControlChars.Tab) Then
                ' Quotes are doubled before the field is wrapped, so a quote inside the data
                ' cannot end the field early.
                If field.IndexOf(""""c) > -1 Then
                    field = field.Replace("""", """""")
                End If
                ' Also wraps fields that hold a comma, a line break, or a leading or trailing
                ' space or tab, so readers keep them whole and unchanged.
                field = """" & field & """"
            End If

            'フィールドを書き込む
            SW.Write(field)
            'カンマを書き込む（最後の列のときは書き込まない）
            If lastColIndex > i Then
                ' A header with no columns writes nothing but the line break.
                SW.Write(",")
            End If
        Next

        '改行する
        SW.Write(vbCrLf)

        'DataTableのデータを書き込む

        'すべての行について、
        ' Every row, including the last, ends with CRLF; a table with no rows still gets its
        ' header line. A null field becomes an empty string through ToString.
        For Each row In DT.Rows
            'すべての列について、
            For j As Integer = 0 To colCount - 1
                'フィールドの値を取得
                Dim field As String = row(j).ToString()
                'フィールド内の「"」を「""」にする
                If (field.IndexOf(""""c) > -1) OrElse _
                    (field.IndexOf(","c) > -1) OrElse _
                    (field.IndexOf(ControlChars.Cr) > -1) OrElse _
                    (field.IndexOf(ControlChars.Lf) > -1) OrElse _
                    (field.StartsWith(" ")) OrElse _
                    (field.StartsWith(ControlChars.Tab)) OrElse _
                    (field.EndsWith(" ")) OrElse _
                    (field.EndsWith(ControlChars.Tab)) Then
                    ' Same rule as the header, applied to each data value after ToString.
                    If field.IndexOf(""""c) > -1 Then
                        'フィールドのなかに「"」が含まれていれば、
                        '「"」を「""」とする
                        field = field.Replace("""", """""")
                    End If
                    'フィールドの前後を「"」で囲む
                    field = """" & field & """"
                End If
                'フィールドを書き込む
                SW.Write(field)
                'カンマを書き込む（最後の列のときは書き込まない）
                If (lastColIndex > j) Then
                    SW.Write(",")
                End If
            Next
            '改行する
            SW.Write(vbCrLf)
        Next

        '閉じる
        SW.Close()
        SW = Nothing

        ' Leaves DT empty for the caller's next Fill; this line runs only if the whole write
        ' succeeded.
        DT = New DataTable
    End Sub
#End Region

#Region "Access一括出力ボタンを押した時の動作"
    ''' <summary>
    ''' Copies the meibo.mdb file from the application folder into the chosen folder, then fills the
    ''' copy table by table through Access取り出し.
    ''' </summary>
    Private Sub Access一括出力ボタン_Click(sender As Object, e As RoutedEventArgs) Handles Access一括出力ボタン.Click
        Try
            ErrorFlag = False
            ' テーブル定義
            テーブル定義()

            Dim UpdateFlag As Boolean = True
            ' The template path is fixed to the application's own directory; if the file is
            ' missing, File.Copy throws.
            Dim 保存元ファイルパス As String = My.Application.Info.DirectoryPath & "\meibo.mdb"

            Dim FBD As New System.Windows.Forms.FolderBrowserDialog
            FBD.Description = "保存するフォルダを指定してください。"
            FBD.RootFolder = Environment.SpecialFolder.Desktop
            FBD.ShowNewFolderButton = True

            If FBD.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If IO.Directory.EnumerateFileSystemEntries(FBD.SelectedPath).Any Then
                    If DRTClass.UpdateFileMsg() = MessageBoxResult.Yes Then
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

                    'ボタンの無効化
                    取り出しボタンクリック後()
                    '日付の設定
                    Dim day As Date = Date.Now
                    Dim 日付 As String = day.ToString("yyyyMMdd(ddd)")
                    ' Opened on the template without a password and closed after the copy.
                    Dim AccessCon As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                                         "Data Source=" & 保存元ファイルパス)
                    AccessCon.Open()
                    ' A single dated .mdb per run, so the summary lists at most one file.
                    Dim 保存先ファイルパス As String = FBD.SelectedPath & "\" & 日付 & "_名簿活用DB.mdb"
                    Dim 保存先ファイル名 As String = 日付 & "_名簿活用DB.mdb"

                    ' When the target exists, the copy overwrites it and the whole fill runs
                    ' inside the Try, so a failure at any table is reported as a locked file.
                    If IO.File.Exists(保存先ファイルパス) Then
                        Try
                            ' Overwrite is True here; in the new-file branch below it is False,
                            ' which is safe only because that branch runs when the file is absent.
                            IO.File.Copy(保存元ファイルパス, 保存先ファイルパス, True)
                            AccessCon.Close()
                            Access取り出し(保存先ファイルパス)
                            保存状態リスト.Add("上書き")
                            上書き保存回数 += 1
                        Catch ex As Exception
                            ErrorFlag = True
                            ' A failed copy skips the Close above, and a failed fill leaves its
                            ' rows in DT; both are released here.
                            AccessCon.Close()
                            DT = New DataTable
                            MessageBox.Show(保存先ファイルパス & vbCrLf & "同名のAccessファイルが開いています。" & vbCrLf & "Accessファイルを閉じてから取り出してください。", "上書きエラー")
                        End Try
                    Else
                        ' Errors in this branch, including failures inside Access取り出し, go to the
                        ' outer Catch, which logs them and calls エラー時復旧.
                        IO.File.Copy(保存元ファイルパス, 保存先ファイルパス)
                        AccessCon.Close()
                        Access取り出し(保存先ファイルパス)
                        保存状態リスト.Add("新規")
                    End If

                    保存ファイル名リスト.Add(保存先ファイル名)
                    総保存回数 += 1

                    ' Shown only when the copy and the fill both finished.
                    If Not ErrorFlag And UpdateFlag Then
                        Dim PreW As New PreservationWindow
                        PreW.保存ファイル名リスト = 保存ファイル名リスト
                        PreW.保存状態リスト = 保存状態リスト
                        PreW.総保存回数 = 総保存回数
                        PreW.上書き保存回数 = 上書き保存回数
                        PreW.ShowDialog()
                    End If
                    'ボタンの無効化の解除
                    取り出しボタンクリック前()
                End If
            End If
        Catch ex As Exception
            'エラーログ
            ログ出力(ex)
            エラー表示(ex)

            エラー時復旧()
            ErrorFlag = True
        End Try
    End Sub

    'Access取り出し
    '------------------------------------------------------------
    '　概要：空のAccessファイルをコピーし、コピーしたものへ各テーブルのデータを書き込む
    '------------------------------------------------------------
    '　第一引数：Accessの保存先パス
    '　戻り値　：なし
    Private Sub Access取り出し(ByVal Access保存先 As String)
        ' Reads from the password-protected source. The copy is opened separately with no
        ' password, so the template must not have one.
        Dim OriginalCon As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                               "Data Source=" & DBfilePath & ";Jet OLEDB:Database Password=" & DBPassword)
        OriginalCon.Open()
        Dim OriginalCmd As New OleDbCommand
        OriginalCmd.Connection = OriginalCon
        ' Opened and closed once per table, then once more for the foreign keys.
        Dim SaveCon As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                               "Data Source=" & Access保存先)


        ' For each table, this loads the source rows into DT, builds an INSERT from DT's column
        ' names, types a parameter for each column and runs one insert per row.
        For i As Integer = 0 To 20
            Dim Cmd As New OleDbCommand
            Cmd.Connection = SaveCon
            SaveCon.Open()
            UIUpdate()
            ' Steps of 5 up to 100 assume the bar maximum of 100 set by 取り出しボタンクリック前 or エラー時復旧;
            ' i=7 gives a value of 35 and the label "35%".
            PB.Value = i * 5
            lblPB.Content = (Math.Round(i / 20 * 100)).ToString & "%"

            ' コマンドオブジェクト生成
            OriginalCmd.CommandText = SELECT文(i)
            ' データテーブルにデータをセット
            DA.SelectCommand = OriginalCmd
            ' Fills through the source connection; DT must be empty here, which the reset at the
            ' end of each pass ensures.
            DA.Fill(DT)

            テーブル名(i) = "INSERT INTO " & テーブル名(i) & " ("
            For DTColumn As Integer = 0 To DT.Columns.Count - 1
                If Not DTColumn = 0 Then
                    テーブル名(i) &= ","
                End If
                テーブル名(i) &= DT.Columns(DTColumn).ColumnName
            Next
            テーブル名(i) &= ")"
            テーブル名(i) &= " Values("
            For DTColumn As Integer = 0 To DT.Columns.Count - 1
                If Not DTColumn = 0 Then
                    テーブル名(i) &= ","
                End If
                テーブル名(i) &= "@" & DT.Columns(DTColumn).ColumnName
            Next
            テーブル名(i) &= ")"

            ' OleDb binds these parameters by position, not by name, so they must be added in the
            ' same column order as the VALUES list; the loops below keep that order.
            Cmd.CommandText = テーブル名(i)
            ' Sized to DT's column count, so every column has a parameter slot whatever branch
            ' types it.
            Dim Para(DT.Columns.Count - 1) As OleDbParameter
            ' Each index has its own type map chosen by column position; if a table's column order
            ' changes, its map must change with it. Index 9 sends every column as VarChar.
            If i = 9 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 0 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    ' For index 0, columns 5, 6, 7 and 9 are text, 11 is a yes/no value, 12 is a
                    ' date, and the rest are integers.
                    If DTColumn = 5 Or DTColumn = 6 Or DTColumn = 7 Or DTColumn = 9 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    ElseIf DTColumn = 11 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    ElseIf DTColumn = 12 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    End If

                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 1 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Or DTColumn = 1 Or DTColumn = 2 Or DTColumn = 3 Or DTColumn = 10 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 7 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 2 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 3 Or DTColumn = 9 Or DTColumn = 10 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    ElseIf DTColumn = 4 Or DTColumn = 6 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 3 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 4 Or DTColumn = 5 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 4 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Or DTColumn = 2 Or DTColumn = 10 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 3 Or DTColumn = 5 Or DTColumn = 7 Or DTColumn = 9 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 5 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Or DTColumn = 8 Or DTColumn = 10 Or DTColumn = 12 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 6 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 2 Or DTColumn = 5 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 7 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 1 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 10 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Or DTColumn = 1 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 14 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Currency)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 11 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Or DTColumn = 4 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 2 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 12 Or i = 14 Or i = 8 Or i = 15 Or i = 13 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 16 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 4 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 17 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 2 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    ElseIf DTColumn = 3 Or DTColumn = 4 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 18 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 1 Or DTColumn = 6 Or DTColumn = 10 Or DTColumn = 11 Or DTColumn = 12 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    ElseIf DTColumn = 4 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            ElseIf i = 19 Then
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    End If
                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            Else
                ' Only index 20 reaches this branch, the joined 基本台帳 query, so the INSERT uses its
                ' AS names as the target's column names.
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    If DTColumn = 0 Or DTColumn = 3 Or DTColumn = 11 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Integer)
                    ElseIf DTColumn = 7 Or DTColumn = 8 Or DTColumn = 10 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Date)
                    ElseIf DTColumn = 18 Or DTColumn = 19 Or DTColumn = 24 Then
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.Boolean)
                    Else
                        Para(DTColumn) = New OleDbParameter("@" & DT.Columns(DTColumn).ColumnName, OleDbType.VarChar)
                    End If

                    Cmd.Parameters.Add(Para(DTColumn))
                Next
            End If

            For DTRow As Integer = 0 To DT.Rows.Count - 1
                For DTColumn As Integer = 0 To DT.Columns.Count - 1
                    ' A DataRow item is never Nothing; a null arrives as DBNull.Value and is
                    ' inserted as NULL.
                    If DT.Rows(DTRow).Item(DTColumn) IsNot Nothing Then
                        Para(DTColumn).Value = DT.Rows(DTRow).Item(DTColumn)
                    End If
                Next
                ' One insert per row on the same command; a failing row stops the fill and leaves
                ' the tables before it filled in the copy.
                Cmd.ExecuteNonQuery()
            Next

            SaveCon.Close()
            ' Reset after each table, so the next SELECT fills an empty table.
            DT = New DataTable
        Next

        OriginalCon.Close()

#Region "外部キーの追加"
        ' Declared with six slots; five constraints are defined and the loop below runs only 0 to
        ' 4.
        Dim SQL(5) As String
        SQL(0) = "ALTER TABLE [選対] ADD FOREIGN KEY (選挙ＩＤ) REFERENCES 選挙名(選挙ＩＤ)"
        SQL(1) = "ALTER TABLE [選対] ADD FOREIGN KEY (候補者ＩＤ) REFERENCES 候補者(候補者ＩＤ)"
        SQL(2) = "ALTER TABLE [購読内容] ADD FOREIGN KEY (購読区分) REFERENCES 購読区分(購読区分)"
        SQL(3) = "ALTER TABLE [購読内容] ADD FOREIGN KEY (機関紙ＩＤ) REFERENCES 紙誌(機関紙ＩＤ)"
        SQL(4) = "ALTER TABLE [組織台帳] ADD FOREIGN KEY (組織ＩＤ) REFERENCES 組織(組織ＩＤ)"

        Dim LastCmd As New OleDbCommand
        LastCmd.Connection = SaveCon
        ' Keys are added only after all the data is in, so the insert order of the tables above
        ' does not matter; rows that break a key make the ALTER fail and the error goes to the
        ' caller.
        SaveCon.Open()
        For i As Integer = 0 To 4
            LastCmd.CommandText = SQL(i)
            LastCmd.ExecuteNonQuery()
        Next
        SaveCon.Close()
#End Region

    End Sub
#End Region

#Region "戻るボタンを押した時の動作"
    ''' <summary>
    ''' Opens a new MainWindow with the same database path, then closes this window, which runs
    ''' AllWindow_Closed.
    ''' </summary>
    Private Sub 戻るボタン_Click(sender As Object, e As RoutedEventArgs) Handles 戻るボタン.Click
        Try
            Dim MW As New MainWindow
            MW.DBfilePath = Me.DBfilePath
            MW.Show()
            Me.Close()
        Catch ex As Exception
            'エラーログ
            ログ出力(ex)

            エラー表示(ex)
        End Try
    End Sub
#End Region

#Region "ウィンドウを閉じた時の動作"
    ''' <summary>
    ''' Closes the connection opened in AllWindow_Loaded.
    ''' </summary>
    Private Sub AllWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            Con.Close()
        Catch ex As Exception
            'エラーログ
            ログ出力(ex)

            エラー表示(ex)
        End Try
    End Sub
#End Region

#Region "ボタンの有効化"
    ''' <summary>
    ''' Returns the bar to a 0 to 100 range at 0 and hides it. The Access export's progress steps
    ''' rely on that maximum.
    ''' </summary>
    Private Sub 取り出しボタンクリック前()
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Visibility.Hidden
        lblPB.Visibility = Visibility.Hidden
        一つのファイルラジオボタン.IsEnabled = True
        ファイル別ラジオボタン.IsEnabled = True
        Excel一括出力ボタン.IsEnabled = True
        CSV一括出力ボタン.IsEnabled = True
        Access一括出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True
    End Sub
#End Region

#Region "ボタンの無効化"
    ''' <summary>
    ''' Called once the folder and overwrite answer are settled, so the user cannot start a second
    ''' export or leave the window during a run.
    ''' </summary>
    Private Sub 取り出しボタンクリック後()
        PB.Visibility = Visibility
        lblPB.Content = ""
        lblPB.Visibility = Visibility
        一つのファイルラジオボタン.IsEnabled = False
        ファイル別ラジオボタン.IsEnabled = False
        Excel一括出力ボタン.IsEnabled = False
        CSV一括出力ボタン.IsEnabled = False
        Access一括出力ボタン.IsEnabled = False
        戻るボタン.IsEnabled = False
    End Sub
#End Region

#Region "エラーが出た時のボタンの有効化"
    ''' <summary>
    ''' Same state as 取り出しボタンクリック前, used after an exception so the buttons are not left disabled.
    ''' DT is replaced too, because a table that failed partway keeps its rows and columns.
    ''' </summary>
    Private Sub エラー時復旧()
        ' Clears the shared table so the next export's first Fill does not add to leftover rows.
        DT = New DataTable
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Visibility.Hidden
        lblPB.Visibility = Visibility.Hidden
        一つのファイルラジオボタン.IsEnabled = True
        ファイル別ラジオボタン.IsEnabled = True
        Excel一括出力ボタン.IsEnabled = True
        CSV一括出力ボタン.IsEnabled = True
        Access一括出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True
    End Sub
#End Region

End Class
