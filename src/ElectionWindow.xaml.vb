' Exports joined address records from a password-protected Jet OLEDB database to .xlsx workbooks
' in a folder the user picks, in one of three layouts chosen by radio buttons: one workbook per
' election with one sheet per candidate, one workbook per election with a single sheet, or one
' workbook holding all rows. Each run first reads ID and name columns into lists. It then builds a
' SELECT from shared column and join fragments for each election (and candidate), fills the shared
' DataTable DT and writes its header and rows to a sheet. Save results go into the counters and
' file-name lists, which are handed to PreservationWindow for display only when no overwrite
' failed. 取り出しボタンクリック後 locks the controls before the writing loop, and 取り出しボタンクリック前 or エラー時復旧
' unlocks them afterwards.
Imports System.Data.OleDb
Imports System.Linq
Imports System.IO
Imports System.Windows
Imports Microsoft.Win32
Imports OfficeOpenXml

''' <summary>
''' Holds the connection settings and the run counters shared by the three export branches. DT, DA
''' and Cmd are fields reused across queries and runs rather than created per query.
''' </summary>
Public Class ElectionWindow
    Private _DBfilePath As String
    ''' <summary>
    ''' Default password that ConnectionString uses until a caller assigns DBPassword.
    ''' </summary>
    Private _DBPassword As String = "<DB_PASSWORD>"
    ''' <summary>
    ''' Both counts are reset to zero at the start of each export run. 総保存回数 grows once per workbook
    ''' that reaches the save step, and 上書き保存回数 counts only successful overwrites of an existing
    ''' file.
    ''' </summary>
    Private _総保存回数, _上書き保存回数 As Integer
    ''' <summary>
    ''' VB gives each name in this declaration its own List instance. Each run replaces both with
    ''' new lists, so a PreservationWindow from an earlier run keeps the lists it was given.
    ''' </summary>
    Private _保存ファイル名リスト, _保存状態リスト As New List(Of String)
    Private _Con As New OleDbConnection
    Private _DS As New DataSet
    ''' <summary>
    ''' Shared by every query, and cleared before and after each fill. Clear removes rows only, so
    ''' columns added by an earlier Fill stay on the table.
    ''' </summary>
    Private _DT As New DataTable
    ''' <summary>
    ''' Starts as an empty adapter whose SelectCommand is pointed at Cmd for the ID and name reads.
    ''' The per-election loops replace it with an adapter built from SQL text, and that replacement
    ''' stays in the field for later runs.
    ''' </summary>
    Private _DA As New OleDbDataAdapter
    ''' <summary>
    ''' Its Connection is rebound to each run's new connection before any query, and its CommandText
    ''' is swapped for every ID or name read.
    ''' </summary>
    Private _Cmd As New OleDbCommand
    ''' <summary>
    ''' Set when an overwrite fails or an exception reaches the click handler, and reset at the
    ''' start of every click. While it is set, the PreservationWindow summary is not shown.
    ''' </summary>
    Private _ErrorFlag As Boolean = False
    Public Sub New()

        ' この呼び出しは、Windows FormsデザイナまたはVisual Basic用デザイナーで必要です。
        Me.InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' Rebuilt on every read from the current DBfilePath and DBPassword, so both must be set before
    ''' an export opens its connection. Each Using block takes one snapshot of it.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            'aceProviderじゃなくて、oleProviderにすると32bitで動作可能になりますが、非推奨です。（なんか色々問題があります。）
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", DBfilePath, DBPassword)
        End Get
    End Property

#Region "変数"
    ''' <summary>
    ''' Passed on to MainWindow by the back button. The exports read it only through
    ''' ConnectionString.
    ''' </summary>
    Public Property DBfilePath As String
        Get
            Return _DBfilePath
        End Get
        Set(value As String)
            _DBfilePath = value
        End Set
    End Property
    ''' <summary>
    ''' Overrides the default held in _DBPassword. ConnectionString reads it on every access, so a
    ''' change applies to the next connection opened.
    ''' </summary>
    Public Property DBPassword As String
        Get
            Return _DBPassword
        End Get
        Set(value As String)
            _DBPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Handed to the PreservationWindow summary after each run, together with 上書き保存回数 and the two
    ''' lists.
    ''' </summary>
    Public Property 総保存回数 As Integer
        Get
            Return _総保存回数
        End Get
        Set(value As Integer)
            _総保存回数 = value
        End Set
    End Property
    Public Property 上書き保存回数 As Integer
        Get
            Return _上書き保存回数
        End Get
        Set(value As Integer)
            _上書き保存回数 = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the bare file names, without the folder, of each workbook that reached the save step,
    ''' in save order.
    ''' </summary>
    Public Property 保存ファイル名リスト As List(Of String)
        Get
            Return _保存ファイル名リスト
        End Get
        Set(value As List(Of String))
            _保存ファイル名リスト = value
        End Set
    End Property
    ''' <summary>
    ''' Holds "新規" for a new file or "上書き" for an overwrite. An overwrite that throws adds no entry
    ''' here.
    ''' </summary>
    Public Property 保存状態リスト As List(Of String)
        Get
            Return _保存状態リスト
        End Get
        Set(value As List(Of String))
            _保存状態リスト = value
        End Set
    End Property
    Private Property Con As OleDbConnection
        Get
            Return _Con
        End Get
        Set(value As OleDbConnection)
            _Con = value
        End Set
    End Property
    Private Property DS As DataSet
        Get
            Return _DS
        End Get
        Set(value As DataSet)
            _DS = value
        End Set
    End Property
    Private Property DT As DataTable
        Get
            Return _DT
        End Get
        Set(value As DataTable)
            _DT = value
        End Set
    End Property
    Private Property DA As OleDbDataAdapter
        Get
            Return _DA
        End Get
        Set(value As OleDbDataAdapter)
            _DA = value
        End Set
    End Property
    Private Property Cmd As OleDbCommand
        Get
            Return _Cmd
        End Get
        Set(value As OleDbCommand)
            _Cmd = value
        End Set
    End Property
    Private Property ErrorFlag As Boolean
        Get
            Return _ErrorFlag
        End Get
        Set(value As Boolean)
            _ErrorFlag = value
        End Set
    End Property
#End Region

#Region "ボタンクリック処理"
    ''' <summary>
    ''' Runs the export chosen by the radio buttons. 選挙候補者分割 is checked first, then 選挙分割, and any
    ''' other state falls to the single-workbook branch. Each branch shows its own folder dialog,
    ''' and a cancelled dialog ends the click with nothing written. Any exception not caught by an
    ''' overwrite Try lands in the outer handler.
    ''' </summary>
    Private Sub Excel出力ボタン_Click(sender As Object, e As RoutedEventArgs) Handles Excel出力ボタン.Click
        '書き出し
        Try
            ' Cleared on each click so that a failure in an earlier run does not suppress this
            ' run's summary.
            ErrorFlag = False
            ' Starts True, so an empty folder is written to without asking. It turns False only
            ' when the folder has an entry and the answer is not Yes.
            Dim UpdateFlag As Boolean = True
            If 選挙候補者分割ラジオボタン.IsChecked = True Then
                'フォルダブラウザーダイアログボックスの作成と設定 ****************************
                Dim フォルダ選択ダイアログボックス As New System.Windows.Forms.FolderBrowserDialog
                '上部に表示する説明テキストを指定する
                フォルダ選択ダイアログボックス.Description = "保存するフォルダを指定してください。"
                'ルートフォルダを指定する
                'デフォルトでDesktop
                フォルダ選択ダイアログボックス.RootFolder = System.Environment.SpecialFolder.Desktop
                'ユーザーが新しいフォルダを作成できるようにする
                'デフォルトでTrue
                フォルダ選択ダイアログボックス.ShowNewFolderButton = True

                'フォルダを選択するダイアログボックスを表示する
                If フォルダ選択ダイアログボックス.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' Any file or subfolder counts, not only .xlsx files or names this export
                    ' would produce.
                    If Directory.EnumerateFileSystemEntries(フォルダ選択ダイアログボックス.SelectedPath).Any Then
                        If UpdateFileMsg() = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        Else
                            UpdateFlag = False
                        End If
                    End If
                    If UpdateFlag Then
                        ' Each query fills a DataSet and is also run again through a reader. The
                        ' DataSet row counts drive the loops, while the lists, which drop null
                        ' values, supply the values.
                        Dim 選挙id_ds As New DataSet
                        Dim 選挙名_ds As New DataSet
                        Dim 候補者id_ds As New DataSet
                        Dim 候補者名_ds As New DataSet
                        Dim 選対_選挙id_ds As New DataSet
                        Dim 選対_候補者id_ds As New DataSet

                        ' IDs are read with GetInt16, so these columns must be 16-bit integers.
                        ' Any other column type makes GetInt16 throw, which ends the run in the
                        ' outer handler.
                        Dim 選挙id_list As New List(Of Integer)
                        Dim 選対_選挙id_list As New List(Of Integer)
                        Dim 選挙名_list As New List(Of String)
                        Dim 候補者_候補者id_list As New List(Of Integer)
                        Dim 選対_候補者id_list As New List(Of Integer)
                        Dim 候補者名_list As New List(Of String)


                        Dim sql_宛名 As String = ""

                        ' One connection serves every query in this branch. The Using closes it
                        ' when an exception jumps to the outer handler, and otherwise after the
                        ' summary dialog closes.
                        Using con As New OleDbConnection(ConnectionString)
                            con.Open()
                            ' Cmd is a field shared with other runs, so it is rebound to this
                            ' connection each time.
                            Cmd.Connection = con

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 選挙ID FROM 選挙名"
                            ' Pointing DA at Cmd before Fill makes the adapter run the same query
                            ' text that the reader below runs again.
                            DA.SelectCommand = Cmd
                            DA.Fill(選挙id_ds, "選挙IDテーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r.Read
                                If Not selectsql_r.IsDBNull(0) Then
                                    選挙id_list.Add(selectsql_r.GetInt16(0))
                                End If
                            Loop
                            selectsql_r.Close()

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 選挙名 FROM 選挙名"
                            DA.SelectCommand = Cmd
                            DA.Fill(選挙名_ds, "選挙名テーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r2 As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r2.Read
                                If Not selectsql_r2.IsDBNull(0) Then

                                    'ファイル名には使用できない文字を代替文字に変換する
                                    選挙名_list.Add(ファイル名変換(selectsql_r2.GetString(0), "〓"))
                                End If
                            Loop
                            selectsql_r2.Close()

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 候補者ID FROM 候補者"
                            DA.SelectCommand = Cmd
                            DA.Fill(候補者id_ds, "候補者IDテーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r3 As OleDbDataReader = Cmd.ExecuteReader

                            '候補者の行数分
                            Do While selectsql_r3.Read
                                If Not selectsql_r3.IsDBNull(0) Then
                                    候補者_候補者id_list.Add(selectsql_r3.GetInt16(0))
                                End If
                            Loop
                            selectsql_r3.Close()

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 候補者名 FROM 候補者"
                            DA.SelectCommand = Cmd
                            DA.Fill(候補者名_ds, "候補者名テーブル")

                            候補者名_list.Add("")
                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r4 As OleDbDataReader = Cmd.ExecuteReader

                            '候補者の行数分
                            Do While selectsql_r4.Read
                                If Not selectsql_r4.IsDBNull(0) Then

                                    'エクセルのシート名には使用できない文字を代替文字に変換する
                                    候補者名_list.Add(シート名変換(selectsql_r4.GetString(0), "〓"))
                                End If
                            Loop
                            selectsql_r4.Close()

                            '-------------------------------------------------------------------------
                            '選挙と候補者の関連付けデータ(選対)を取得している
                            '選挙IDが複数行になることがあり！
                            '-------------------------------------------------------------------------
                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 選挙ID FROM 選対"
                            DA.SelectCommand = Cmd
                            DA.Fill(選対_選挙id_ds, "選挙IDテーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r5 As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r5.Read
                                If Not selectsql_r5.IsDBNull(0) Then
                                    選対_選挙id_list.Add(selectsql_r5.GetInt16(0))
                                End If
                            Loop
                            selectsql_r5.Close()

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 候補者ID FROM 選対"
                            DA.SelectCommand = Cmd
                            DA.Fill(選対_候補者id_ds, "候補者IDテーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r6 As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r6.Read
                                If Not selectsql_r6.IsDBNull(0) Then
                                    選対_候補者id_list.Add(selectsql_r6.GetInt16(0))
                                End If
                            Loop
                            selectsql_r6.Close()

                            総保存回数 = 0
                            上書き保存回数 = 0
                            保存ファイル名リスト = New List(Of String)
                            保存状態リスト = New List(Of String)

                            取り出しボタンクリック後()

                            候補者名_list(0) = "候補者なし"
                            ' One step per election row. PB.Value is set to i + 1, so the last
                            ' election reaches the maximum.
                            PB.Maximum = 選挙id_ds.Tables(0).Rows.Count
                            Dim 選挙インデックス As Integer = 0
                            Dim 候補者インデックス As Integer = 0

                            ' Each outer pass is one election. 選挙インデックス always equals i
                            ' and indexes 選挙id_list and 選挙名_list together. The loop bound is the
                            ' DataSet row count while those lists skip null IDs, so the pairing
                            ' holds only when no ID is null and both SELECTs return rows in the
                            ' same order.
                            For i As Integer = 0 To 選挙id_ds.Tables(0).Rows.Count - 1
                                Dim excelp As ExcelPackage = New ExcelPackage()
                                Dim excelファイルパス As String = ""
                                Dim excelファイルパス_一覧用 As String = ""
                                候補者インデックス = 0

                                ' Each inner pass is one candidate in 候補者 row order.
                                ' 候補者インデックス always equals j, and it is reset to zero for
                                ' each election at the line above.
                                For j As Integer = 0 To 候補者id_ds.Tables(0).Rows.Count - 1

                                    ' Called on every candidate pass, before the progress values
                                    ' change.
                                    UIUpdate()
                                    ' The value depends only on the election, so it repeats for
                                    ' each candidate of the same election.
                                    PB.Value = i + 1
                                    ' Worked example: with 3 elections, the first pass shows
                                    ' Round(1 / 3 * 100) = Round(33.3) = 33% and the last shows
                                    ' 100%. Math.Round takes a .5 value to the even number, so
                                    ' 12.5 shows as 12.
                                    lblPB.Content = (Math.Round(PB.Value / 選挙id_ds.Tables(0).Rows.Count * 100)).ToString & "%"

                                    '選対に登録のない選挙は保存せずに次の選挙へ
                                    If Not 選対_選挙id_list.Contains(選挙id_list(選挙インデックス)) Then
                                        ' Leaves the candidate loop at once, so an election
                                        ' missing from 選対 gets no workbook and no list entry. The
                                        ' jump target still clears excelp and advances 選挙インデックス.
                                        GoTo 次の選挙
                                    End If

                                    ' The column list and the join text come from CS基本台帳, CS選対,
                                    ' IJ市町村コード and IJ選対. The seven opening parentheses here have
                                    ' to be closed by that join text.
                                    sql_宛名 = "SELECT " & CS基本台帳 & CS選対
                                    sql_宛名 = sql_宛名 & " FROM (((((((" & IJ市町村コード & IJ選対
                                    ' The ID is an Integer concatenated straight into the SQL
                                    ' text, so no quoting is applied.
                                    sql_宛名 = sql_宛名 & " WHERE 選対.選挙ID = " & 選挙id_list(選挙インデックス)

                                    ' Filtering on both IDs selects one election-candidate pair. A
                                    ' pair with no rows adds no sheet.
                                    sql_宛名 = sql_宛名 & " AND 選対.候補者ID = " & 候補者_候補者id_list(候補者インデックス)

                                    ' Rows come out sorted by 基本台帳２.名前ID, and the sheet keeps that
                                    ' order.
                                    sql_宛名 = sql_宛名 & " ORDER BY 基本台帳２.名前ID"
                                    ' Replaces the DA field with an adapter on the already open
                                    ' connection. Fill leaves an open connection open, so later
                                    ' pairs reuse it.
                                    DA = New OleDbDataAdapter(sql_宛名, con)
                                    ' Removes the previous pair's rows so they do not carry into
                                    ' this fill.
                                    DT.Clear()
                                    DA.Fill(DT)
                                    If DT.Rows.Count > 0 Then

                                        Dim 日付 As Date = DateTime.Now
                                        ' The (ddd) part is the day-of-week abbreviation in the
                                        ' current culture.
                                        Dim 年月日 As String = 日付.ToString("yyyyMMdd(ddd)")

                                        ' Every candidate with rows rebuilds the same path for the
                                        ' election. All of the election's sheets therefore land in
                                        ' the one workbook excelp saves after the candidate loop.
                                        excelファイルパス = フォルダ選択ダイアログボックス.SelectedPath &
                                                        "\選挙情報_" & 年月日 & "_" & 選挙id_list(選挙インデックス).ToString & "_" & 選挙名_list(選挙インデックス)
                                        ' Caps the name before the extension: a 230-character path
                                        ' is cut to 213 characters and becomes 218 once ".xlsx" is
                                        ' added. The cut can fall inside the election name or the
                                        ' ID.
                                        If excelファイルパス.Length > 213 Then
                                            excelファイルパス = excelファイルパス.Remove(213)
                                        End If
                                        excelファイルパス = excelファイルパス & ".xlsx"
                                        ' The list name is built from the same parts but without
                                        ' the folder and without the 213-character cut, so it can
                                        ' be longer than the saved file name.
                                        excelファイルパス_一覧用 = "選挙情報_" & 年月日 & "_" & 選挙id_list(選挙インデックス).ToString & "_" & 選挙名_list(選挙インデックス) & ".xlsx"

                                        ' 候補者名_list has one more entry than 候補者_候補者id_list because
                                        ' it starts with a placeholder at index 0. That
                                        ' placeholder is set to "候補者なし" before the loop, so the
                                        ' candidate's own name is one index further on.
                                        ' Worksheets.Add rejects a name already in the workbook,
                                        ' so the candidate ID in the name keeps sheets distinct.
                                        Dim sheetname As String = 候補者_候補者id_list(候補者インデックス) & "_" & 候補者名_list(候補者インデックス + 1)
                                        Dim ws As ExcelWorksheet = excelp.Workbook.Worksheets.Add(sheetname)

                                        'エクセルシート記載処理*************************************************
                                        '一行目 項目名記載処理
                                        For k As Integer = 0 To DT.Columns.Count - 1
                                            ' Row 1 takes the column names. Worksheet cells are
                                            ' 1-based, hence k + 1.
                                            ws.Cells(1, k + 1).Value = DT.Columns(k).ColumnName
                                        Next

                                        '二行目以降 データ記載処理
                                        For k As Integer = 0 To DT.Rows.Count - 1
                                            For l As Integer = 0 To DT.Columns.Count - 1
                                                ' Row k of DT goes to sheet row k + 2, below the
                                                ' header. Every value is written as text through
                                                ' ToString, so numbers and dates arrive as strings
                                                ' and DBNull becomes an empty string.
                                                ws.Cells(k + 2, l + 1).Value = DT.Rows(k).ItemArray(l).ToString
                                            Next
                                        Next
                                        ws = Nothing
                                        '***********************************************************************
                                    End If
                                    ' Clearing again after the sheet is written keeps DT empty
                                    ' between pairs.
                                    DT.Clear()
                                    候補者インデックス += 1
                                Next

                                '---------------------| エクセルファイル保存処理 [Begin] |---------------------
                                ' No candidate of this election had rows, so there is no sheet and
                                ' no path, and no file is saved.
                                If excelファイルパス = "" Then GoTo 次の選挙

                                ' Only the overwrite path catches its own failure. A save to a new
                                ' file that throws goes to the outer handler and ends the whole
                                ' run.
                                If File.Exists(excelファイルパス) Then
                                    '--------------------------------------------------------------------------------------------------------------
                                    'PC選択先に同名のファイルが存在する場合xlsxファイルへの上書き処理
                                    Try
                                        Dim newFile As FileInfo = New FileInfo(excelファイルパス)
                                        ' SaveAs throws when the target file is locked, for
                                        ' example while it is open in another program. The catch
                                        ' reports this and the loop goes on to the next election.
                                        excelp.SaveAs(newFile)
                                        保存状態リスト.Add("上書き")
                                        上書き保存回数 = 上書き保存回数 + 1
                                    Catch ex As Exception
                                        ' Marks the run so the summary window is not shown. The
                                        ' file name and 総保存回数 below are still recorded.
                                        ErrorFlag = True
                                        MessageBox.Show(excelファイルパス & vbCrLf &
                                                        "同名のExcelファイルが開いています。" & vbCrLf &
                                                        "Excelファイルを閉じてから取り出してください。",
                                                        "上書きエラー")

                                    End Try

                                Else
                                    '--------------------------------------------------------------------------------------------------------------
                                    'PC選択先に同名のファイルが存在しない場合xlsxファイルへの新規保存処理
                                    Dim newFile As FileInfo = New FileInfo(excelファイルパス)
                                    excelp.SaveAs(newFile)
                                    保存状態リスト.Add("新規")
                                End If
                                '---------------------| エクセルファイル保存処理 [End] |-----------------------

                                保存ファイル名リスト.Add(excelファイルパス_一覧用)
                                総保存回数 = 総保存回数 + 1
次の選挙:
                                ' Reached after a save, after a skipped election or when no sheet
                                ' was written. 選挙インデックス advances on every path, so it stays equal
                                ' to i.
                                excelp = Nothing
                                選挙インデックス += 1
                            Next


                            ' The summary opens only when no overwrite failed in this run.
                            If ErrorFlag = False And UpdateFlag = True Then
                                Dim w As New PreservationWindow With
                                {.保存ファイル名リスト = 保存ファイル名リスト,
                                    .保存状態リスト = 保存状態リスト,
                                    .総保存回数 = 総保存回数,
                                    .上書き保存回数 = 上書き保存回数}
                                ' ShowDialog blocks until the summary closes, and only then are
                                ' the controls re-enabled.
                                w.ShowDialog()
                            End If
                            取り出しボタンクリック前()

                        End Using

                    End If
                End If
            ElseIf 選挙分割ラジオボタン.IsChecked = True Then
                'フォルダブラウザーダイアログボックスの作成と設定 ****************************
                Dim フォルダ選択ダイアログボックス As New System.Windows.Forms.FolderBrowserDialog
                '上部に表示する説明テキストを指定する
                フォルダ選択ダイアログボックス.Description = "保存するフォルダを指定してください。"
                'ルートフォルダを指定する
                'デフォルトでDesktop
                フォルダ選択ダイアログボックス.RootFolder = System.Environment.SpecialFolder.Desktop
                'ユーザーが新しいフォルダを作成できるようにする
                'デフォルトでTrue
                フォルダ選択ダイアログボックス.ShowNewFolderButton = True

                'フォルダを選択するダイアログボックスを表示する
                If フォルダ選択ダイアログボックス.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If Directory.EnumerateFileSystemEntries(フォルダ選択ダイアログボックス.SelectedPath).Any Then
                        If UpdateFileMsg() = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        Else
                            UpdateFlag = False
                        End If
                    End If
                    If UpdateFlag Then

                        ' This branch reads only election IDs and names. Each election gets at
                        ' most one workbook, with one sheet holding all of its 選対 rows.
                        Dim 選対_選挙id_ds As New DataSet
                        Dim 選挙名_選挙id_ds As New DataSet
                        Dim 選挙名_ds As New DataSet

                        ' May hold the same election ID many times, once per 選対 row. It is used
                        ' only for Contains.
                        Dim 選対_選挙id_list As New List(Of Integer)
                        Dim 選挙名_選挙id_list As New List(Of Integer)
                        Dim 選挙名_list As New List(Of String)

                        Dim sql_宛名 As String = ""

                        Using con As New OleDbConnection(ConnectionString)
                            con.Open()
                            Cmd.Connection = con

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 選挙ID FROM 選対"
                            DA.SelectCommand = Cmd
                            DA.Fill(選対_選挙id_ds, "選対_選挙IDテーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r.Read
                                If Not selectsql_r.IsDBNull(0) Then
                                    選対_選挙id_list.Add(selectsql_r.GetInt16(0))
                                End If
                            Loop
                            selectsql_r.Close()

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 選挙ID FROM 選挙名"
                            DA.SelectCommand = Cmd
                            DA.Fill(選挙名_選挙id_ds, "選挙名_選挙IDテーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r2 As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r2.Read
                                If Not selectsql_r2.IsDBNull(0) Then
                                    選挙名_選挙id_list.Add(selectsql_r2.GetInt16(0))
                                End If
                            Loop
                            selectsql_r2.Close()

                            'SQLの実行 (SELECT)
                            Cmd.CommandText = "SELECT 選挙名 FROM 選挙名"
                            DA.SelectCommand = Cmd
                            DA.Fill(選挙名_ds, "選挙名テーブル")

                            'SQL実行の実体(戻りがリード)
                            Dim selectsql_r3 As OleDbDataReader = Cmd.ExecuteReader

                            '選挙の行数分
                            Do While selectsql_r3.Read
                                If Not selectsql_r3.IsDBNull(0) Then

                                    'ファイル名には使用できない文字を代替文字に変換する
                                    選挙名_list.Add(ファイル名変換(selectsql_r3.GetString(0), "〓"))
                                End If
                            Loop
                            selectsql_r3.Close()

                            総保存回数 = 0
                            上書き保存回数 = 0
                            保存ファイル名リスト = New List(Of String)
                            保存状態リスト = New List(Of String)

                            取り出しボタンクリック後()

                            Dim 選挙インデックス As Integer = 0
                            ' The loop runs over the 選挙名 rows, while 選挙名_選挙id_list and 選挙名_list,
                            ' which skip nulls, are indexed in step by 選挙インデックス.
                            PB.Maximum = 選挙名_選挙id_ds.Tables(0).Rows.Count
                            For i As Integer = 0 To 選挙名_選挙id_ds.Tables(0).Rows.Count - 1
                                UIUpdate()
                                PB.Value = i + 1
                                ' Worked example: with 4 elections, the second pass shows Round(2
                                ' / 4 * 100) = 50%.
                                lblPB.Content = (Math.Round(PB.Value / 選挙名_選挙id_ds.Tables(0).Rows.Count * 100)).ToString & "%"

                                Dim excelp As ExcelPackage = New ExcelPackage()
                                Dim excelファイルパス As String = ""
                                Dim excelファイルパス_一覧用 As String = ""
                                ' An election absent from 選対 skips the query and the file and goes
                                ' to the Else, which only advances the index.
                                If 選対_選挙id_list.Contains(選挙名_選挙id_list(選挙インデックス)) Then
                                    sql_宛名 = "SELECT " & CS基本台帳 & CS選対
                                    sql_宛名 = sql_宛名 & " FROM (((((((" & IJ市町村コード & IJ選対
                                    ' Unlike the first branch there is no 候補者ID filter, so the
                                    ' rows of every candidate of this election end up on one
                                    ' sheet.
                                    sql_宛名 = sql_宛名 & " WHERE 選対.選挙ID = " & 選挙名_選挙id_list(選挙インデックス)
                                    sql_宛名 = sql_宛名 & " ORDER BY 基本台帳２.名前ID"
                                    DA = New OleDbDataAdapter(sql_宛名, con)
                                    DT.Clear()
                                    DA.Fill(DT)

                                    If DT.Rows.Count > 0 Then

                                        Dim 日付 As Date = DateTime.Now
                                        Dim 年月日 As String = 日付.ToString("yyyyMMdd(ddd)")

                                        excelファイルパス = フォルダ選択ダイアログボックス.SelectedPath &
                                                            "\選挙情報_" & 年月日 & "_" & 選挙名_選挙id_list(選挙インデックス) & "_" & 選挙名_list(選挙インデックス)
                                        ' Same cap as the first branch: the path before ".xlsx" is
                                        ' at most 213 characters.
                                        If excelファイルパス.Length > 213 Then
                                            excelファイルパス = excelファイルパス.Remove(213)
                                        End If
                                        excelファイルパス = excelファイルパス & ".xlsx"
                                        excelファイルパス_一覧用 = "選挙情報_" & 年月日 & "_" & 選挙名_選挙id_list(選挙インデックス) & "_" & 選挙名_list(選挙インデックス) & ".xlsx"

                                        ' A fixed sheet name works here because each workbook gets
                                        ' exactly one sheet.
                                        Dim ws As ExcelWorksheet = excelp.Workbook.Worksheets.Add("Sheet1")

                                        'エクセルシート記載処理*************************************************
                                        '一行目 項目名記載処理
                                        For j As Integer = 0 To DT.Columns.Count - 1
                                            ws.Cells(1, j + 1).Value = DT.Columns(j).ColumnName
                                        Next

                                        '二行目以降 データ記載処理
                                        For j As Integer = 0 To DT.Rows.Count - 1
                                            For k As Integer = 0 To DT.Columns.Count - 1
                                                ws.Cells(j + 2, k + 1).Value = DT.Rows(j).ItemArray(k).ToString
                                            Next
                                        Next
                                        ws = Nothing
                                        '***********************************************************************
                                    End If

                                    DT.Clear()
                                    ' The election's query returned no rows, so there is no sheet
                                    ' and no path, and no file is saved.
                                    If excelファイルパス = "" Then GoTo 選挙分割_次の選挙

                                    '---------------------| エクセルファイル保存処理 [Begin] |---------------------
                                    If File.Exists(excelファイルパス) Then
                                        '--------------------------------------------------------------------------------------------------------------
                                        'PC選択先に同名のファイルが存在する場合xlsxファイルへの上書き処理
                                        Try
                                            Dim newFile As FileInfo = New FileInfo(excelファイルパス)
                                            ' An overwrite failure is shown, and the loop
                                            ' continues with the next election.
                                            excelp.SaveAs(newFile)
                                            保存状態リスト.Add("上書き")
                                            上書き保存回数 = 上書き保存回数 + 1
                                        Catch ex As Exception
                                            ErrorFlag = True
                                            MessageBox.Show(excelファイルパス & vbCrLf &
                                                            "同名のExcelファイルが開いています。" & vbCrLf &
                                                            "Excelファイルを閉じてから取り出してください。",
                                                            "上書きエラー")

                                        End Try

                                    Else
                                        '--------------------------------------------------------------------------------------------------------------
                                        'PC選択先に同名のファイルが存在しない場合xlsxファイルへの新規保存処理
                                        Dim newFile As FileInfo = New FileInfo(excelファイルパス)
                                        ' A failure here is not caught locally and ends the run in
                                        ' the outer handler.
                                        excelp.SaveAs(newFile)
                                        保存状態リスト.Add("新規")
                                    End If
                                    '---------------------| エクセルファイル保存処理 [End] |-----------------------
                                    excelp = Nothing
                                    保存ファイル名リスト.Add(excelファイルパス_一覧用)
                                    総保存回数 = 総保存回数 + 1
選挙分割_次の選挙:
                                    選挙インデックス += 1
                                Else
                                    ' Keeps 選挙インデックス in step with i for an election that has no 選対
                                    ' row.
                                    excelp = Nothing
                                    選挙インデックス += 1
                                End If
                            Next

                            If ErrorFlag = False And UpdateFlag = True Then
                                Dim w As New PreservationWindow With
                                {.保存ファイル名リスト = 保存ファイル名リスト,
                                    .保存状態リスト = 保存状態リスト,
                                    .総保存回数 = 総保存回数,
                                    .上書き保存回数 = 上書き保存回数}
                                w.ShowDialog()
                            End If
                            取り出しボタンクリック前()

                        End Using

                    End If
                End If
            Else
                'フォルダブラウザーダイアログボックスの作成と設定 ****************************
                Dim フォルダ選択ダイアログボックス As New System.Windows.Forms.FolderBrowserDialog
                '上部に表示する説明テキストを指定する
                フォルダ選択ダイアログボックス.Description = "保存するフォルダを指定してください。"
                'ルートフォルダを指定する
                'デフォルトでDesktop
                フォルダ選択ダイアログボックス.RootFolder = System.Environment.SpecialFolder.Desktop
                'ユーザーが新しいフォルダを作成できるようにする
                'デフォルトでTrue
                フォルダ選択ダイアログボックス.ShowNewFolderButton = True

                'フォルダを選択するダイアログボックスを表示する
                If フォルダ選択ダイアログボックス.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If Directory.EnumerateFileSystemEntries(フォルダ選択ダイアログボックス.SelectedPath).Any Then
                        If UpdateFileMsg() = MessageBoxResult.Yes Then
                            UpdateFlag = True
                        Else
                            UpdateFlag = False
                        End If
                    End If
                    If UpdateFlag Then
                        ' The date is taken once, so the file name is fixed for the run. Running
                        ' twice on one day into the same folder overwrites the earlier workbook.
                        Dim 日付 As Date = DateTime.Now
                        Dim 年月日 As String = 日付.ToString("yyyyMMdd(ddd)")

                        ' The whole result goes into one workbook, so there is no per-election
                        ' loop and no path cap here.
                        Dim excelp As ExcelPackage = New ExcelPackage()

                        総保存回数 = 0
                        上書き保存回数 = 0
                        保存ファイル名リスト = New List(Of String)
                        保存状態リスト = New List(Of String)

                        取り出しボタンクリック後()

                        ' The connection is never opened explicitly here. Fill opens it for the
                        ' query and closes it again, and both Using blocks dispose before the
                        ' sheet is written.
                        Using con As New OleDbConnection(ConnectionString)
                            ' This local DA hides the DA field inside the Using, so the field is
                            ' left unchanged. With no WHERE clause, every joined row is read.
                            Using DA As New OleDbDataAdapter("SELECT " & CS基本台帳 & CS選対 &
                                       " FROM (((((((" & IJ市町村コード & IJ選対 &
                                       " ORDER BY 基本台帳２.名前ID", con)
                                DT.Clear()
                                DA.Fill(DT)
                            End Using
                        End Using

                        Dim ws As ExcelWorksheet = excelp.Workbook.Worksheets.Add("Sheet1")
                        'エクセルシート記載処理*************************************************
                        '一行目 項目名記載処理

                        PB.Maximum = DT.Rows.Count - 1
                        ' PB.Maximum was set to the row count minus one because PB.Value runs from
                        ' 0 up to that bound in the row loop below.
                        For j As Integer = 0 To DT.Columns.Count - 1
                            ws.Cells(1, j + 1).Value = DT.Columns(j).ColumnName
                        Next

                        '二行目以降 データ記載処理
                        For j As Integer = 0 To DT.Rows.Count - 1
                            UIUpdate()
                            ' Here the value is j, running from 0 to Rows.Count − 1, unlike the
                            ' per-election branches, which use i + 1.
                            PB.Value = j
                            ' Worked example: with 5 rows the passes show 0, 25, 50, 75 and 100%.
                            ' With a single row the formula would divide by zero, so the If
                            ' substitutes 1 and the label shows 100%.
                            lblPB.Content = (Math.Round(If(DT.Rows.Count = 1, 1, PB.Value / (DT.Rows.Count - 1)) * 100)).ToString & "%"

                            For k As Integer = 0 To DT.Columns.Count - 1
                                ws.Cells(j + 2, k + 1).Value = DT.Rows(j).ItemArray(k).ToString
                            Next
                        Next
                        '***********************************************************************

                        Dim excelファイルパス As String = フォルダ選択ダイアログボックス.SelectedPath & "\選挙情報_" & 年月日 & "_名簿活用DB" & ".xlsx"
                        ' No cap is applied here, since apart from the folder the name has only
                        ' fixed parts and the date.
                        Dim excelファイルパス_一覧用 As String = "選挙情報_" & 年月日 & "_名簿活用DB" & ".xlsx"
                        '---------------------| エクセルファイル保存処理 [Begin] |---------------------
                        'PC選択先に同名のファイルが存在する場合xlsxファイルへの上書き処理
                        If File.Exists(excelファイルパス) Then

                            'PC選択先に同名のファイルが存在する場合xlsxファイルへの上書き処理
                            Try
                                Dim newFile As FileInfo = New FileInfo(excelファイルパス)
                                excelp.SaveAs(newFile)
                                保存状態リスト.Add("上書き")
                                上書き保存回数 = 上書き保存回数 + 1
                            Catch ex As Exception
                                ErrorFlag = True
                                MessageBox.Show(excelファイルパス & vbCrLf &
                                                "同名のExcelファイルが開いています。" & vbCrLf &
                                                "Excelファイルを閉じてから取り出してください。",
                                                "上書きエラー")

                            End Try

                        Else
                            'PC選択先に同名のファイルが存在しない場合xlsxファイルへの新規保存処理

                            Dim newFile As FileInfo = New FileInfo(excelファイルパス)
                            excelp.SaveAs(newFile)
                            保存状態リスト.Add("新規")
                        End If
                        '---------------------| エクセルファイル保存処理 [End] |-----------------------

                        ws = Nothing
                        excelp = Nothing

                        保存ファイル名リスト.Add(excelファイルパス_一覧用)
                        総保存回数 = 総保存回数 + 1

                        If ErrorFlag = False And UpdateFlag = True Then
                            Dim w As New PreservationWindow With
                                {.保存ファイル名リスト = 保存ファイル名リスト,
                                    .保存状態リスト = 保存状態リスト,
                                    .総保存回数 = 総保存回数,
                                    .上書き保存回数 = 上書き保存回数}
                            w.ShowDialog()
                        End If
                        取り出しボタンクリック前()
                    End If
                End If
            End If
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
            エラー時復旧()
            ' Set after the controls are restored. The next click clears it again at its start.
            ErrorFlag = True
        End Try
    End Sub
    ''' <summary>
    ''' Opens MainWindow with the current database path and then closes this window. Showing the new
    ''' window first keeps one window open throughout.
    ''' </summary>
    Private Sub 戻るボタン_Click(sender As Object, e As RoutedEventArgs) Handles 戻るボタン.Click
        '戻る
        Try
            Dim w As New MainWindow With
                {.DBfilePath = DBfilePath}
            w.Show()
            Me.Close()
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub
#End Region

#Region "メソッド"
    ''' <summary>
    ''' Restores the idle layout: PB is reset to 0 on a 0–100 scale and hidden with its label, and
    ''' every radio button and both buttons are enabled again. Each branch calls this after its
    ''' summary dialog.
    ''' </summary>
    Private Sub 取り出しボタンクリック前()
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Visibility.Hidden
        lblPB.Visibility = Visibility.Hidden
        選挙候補者分割ラジオボタン.IsEnabled = True
        選挙分割ラジオボタン.IsEnabled = True
        一括ラジオボタン.IsEnabled = True
        Excel出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Locks the option buttons and both action buttons so that no second export or window switch
    ''' can start during a run. Also clears the percent label left by the previous run.
    ''' </summary>
    Private Sub 取り出しボタンクリック後()
        ' Copying the window's own Visibility shows PB and its label whenever the window itself is
        ' shown.
        PB.Visibility = Me.Visibility
        lblPB.Content = ""
        lblPB.Visibility = Me.Visibility
        選挙候補者分割ラジオボタン.IsEnabled = False
        選挙分割ラジオボタン.IsEnabled = False
        一括ラジオボタン.IsEnabled = False
        Excel出力ボタン.IsEnabled = False
        戻るボタン.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Applies the same settings as 取り出しボタンクリック前. The outer handler calls it so that an exception
    ''' mid-run does not leave the controls disabled and PB visible.
    ''' </summary>
    Private Sub エラー時復旧()
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Visibility.Hidden
        lblPB.Visibility = Visibility.Hidden
        選挙候補者分割ラジオボタン.IsEnabled = True
        選挙分割ラジオボタン.IsEnabled = True
        一括ラジオボタン.IsEnabled = True
        Excel出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True
    End Sub
#End Region

End Class
