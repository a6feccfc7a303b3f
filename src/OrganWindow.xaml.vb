' Exports subscription records from a Jet database into .xlsx workbooks built with ExcelPackage,
' in one of three modes chosen by radio buttons: one workbook per 機関紙ID with a sheet per 購読区分, one
' workbook per 機関紙ID with a single sheet, or one workbook holding every joined row. Each mode asks
' for a target folder and, when the folder already holds entries, continues only if
' DRTClass.UpdateFileMsg returns Yes. It then loads lookup lists through the shared Cmd and DA
' fields and locks the controls with 取り出しボタンクリック後 while writing. Save counts and short file names
' build up in the class properties and go to PreservationWindow only when no overwrite failed.
' 取り出しボタンクリック前 restores the controls afterwards, and エラー時復旧 does so when an exception reaches the
' outer Catch.
Imports System.Data.OleDb
Imports System.Windows
Imports OfficeOpenXml

''' <summary>
''' Code-behind for the export window; its fields keep the connection settings, the shared ADO.NET
''' objects and the per-export save results between the event handlers below.
''' </summary>
Public Class OrganWindow

#Region "フィールド"

    ''' <summary>
    ''' Path of the database file; it feeds ConnectionString and is handed back to MainWindow by the
    ''' back button.
    ''' </summary>
    Private _DBfilePath As String

    ''' <summary>
    ''' Initial value behind DBPassword; ConnectionString reads it through the property, so a caller
    ''' can replace it before any export opens a connection.
    ''' </summary>
    Private _DBPassword As String = "<DB_PASSWORD>"

    ''' <summary>
    ''' Number of workbooks that reached the save step in the current export; zeroed at the start of
    ''' every export and passed to PreservationWindow.
    ''' </summary>
    Private _総保存回数 As Integer = 0

    ''' <summary>
    ''' Incremented only when the target file already existed and SaveAs on it completed without an
    ''' exception.
    ''' </summary>
    Private _上書き保存回数 As Integer = 0

    ''' <summary>
    ''' Receives the file name without its folder for each workbook that reaches the save step, in
    ''' save order.
    ''' </summary>
    Private _保存ファイル名リスト As New List(Of String)

    ''' <summary>
    ''' Receives "新規" when the file was created and "上書き" when an existing file was overwritten.
    ''' </summary>
    Private _保存状態リスト As New List(Of String)

    Private _Con As New OleDbConnection

    Private _DS As New DataSet

    ''' <summary>
    ''' Shared result table for every export query. Each use calls Clear first so rows from the
    ''' previous 機関紙 or mode never carry over; all queries select the same columns, so the schema
    ''' from the first Fill stays valid.
    ''' </summary>
    Private _DT As New DataTable

    ''' <summary>
    ''' Starts as a parameterless adapter that uses Cmd for the lookup fills; the per-ID export
    ''' loops then replace it with a new adapter bound to the open connection.
    ''' </summary>
    Private _DA As New OleDbDataAdapter

    ''' <summary>
    ''' Set when an overwrite fails or any exception reaches the outer Catch; while it is True the
    ''' PreservationWindow summary is not shown.
    ''' </summary>
    Private _ErrorFlag As Boolean = False

    ''' <summary>
    ''' Shared command whose Connection and CommandText are reassigned for each lookup; both DA.Fill
    ''' and the following ExecuteReader run whatever text it currently holds.
    ''' </summary>
    Private _Cmd As New OleDb.OleDbCommand


#End Region

#Region "プロパティ"

    Public ReadOnly Property ConnectionString As String
        Get
            ' Built on every read, so a change to DBfilePath or DBPassword applies to the next
            ' connection opened; both values are inserted as they stand.
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", Me.DBfilePath, Me.DBPassword)
        End Get
    End Property

    Public Property DBfilePath() As String
        Get
            Return _DBfilePath
        End Get
        Set(ByVal value As String)
            _DBfilePath = value
        End Set
    End Property

    Public Property DBPassword() As String
        Get
            Return _DBPassword
        End Get
        Set(ByVal value As String)
            _DBPassword = value
        End Set
    End Property

    Public Property 総保存回数 As Integer
        Get
            Return _総保存回数
        End Get
        Set(ByVal value As Integer)
            _総保存回数 = value
        End Set
    End Property

    Public Property 上書き保存回数 As Integer
        Get
            Return _上書き保存回数
        End Get
        Set(ByVal value As Integer)
            _上書き保存回数 = value
        End Set
    End Property

    ''' <summary>
    ''' Replaced with a new list at the start of each export, so names from an earlier run never
    ''' appear in the next summary.
    ''' </summary>
    Public Property 保存ファイル名リスト As List(Of String)
        Get
            Return _保存ファイル名リスト
        End Get
        Set(ByVal value As List(Of String))
            _保存ファイル名リスト = value
        End Set
    End Property

    Public Property 保存状態リスト As List(Of String)
        Get
            Return _保存状態リスト
        End Get
        Set(ByVal value As List(Of String))
            _保存状態リスト = value
        End Set
    End Property

    Private Property Con As OleDbConnection
        Get
            Return _Con
        End Get
        Set(ByVal value As OleDbConnection)
            _Con = value
        End Set
    End Property

    Private Property DS As DataSet
        Get
            Return _DS
        End Get
        Set(ByVal value As DataSet)
            _DS = value
        End Set
    End Property

    Private Property DT As DataTable
        Get
            Return _DT
        End Get
        Set(ByVal value As DataTable)
            _DT = value
        End Set
    End Property

    Private Property DA As OleDbDataAdapter
        Get
            Return _DA
        End Get
        Set(ByVal value As OleDbDataAdapter)
            _DA = value
        End Set
    End Property

    Private Property ErrorFlag As Boolean
        Get
            Return _ErrorFlag
        End Get
        Set(ByVal value As Boolean)
            _ErrorFlag = value
        End Set
    End Property

    Private Property Cmd As OleDb.OleDbCommand
        Get
            Return _Cmd
        End Get
        Set(ByVal value As OleDb.OleDbCommand)
            _Cmd = value
        End Set
    End Property

#End Region

#Region "イベント"

    ''' <summary>
    ''' Excel出力ボタンクリック時発生するイベント
    ''' </summary>
    ''' <param name="sender">イベントを呼び出したオブジェクト</param>
    ''' <param name="e">イベント時のパラメータが格納されたオブジェクト</param>
    ''' <remarks></remarks>
    Private Sub Excel出力ボタン_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Excel出力ボタン.Click

        ' Any exception from any of the three modes lands in the outer Catch, which logs it, shows
        ' it and re-enables the controls.
        Try

            ' Cleared first so a failure from a previous export does not suppress this run's
            ' summary window.
            ErrorFlag = False

            ' Stays True when the chosen folder is empty; only a non-Yes answer from
            ' DRTClass.UpdateFileMsg turns it off.
            Dim 処理続行 As Boolean = True


            '機関紙IDのテーブルを作り格納し、機関紙のひとまとまりを作る
            Dim DS機関紙ID As New DataSet
            '機関紙名のテーブルを作る
            Dim DS機関紙名 As New DataSet
            '購読区分のテーブルを作る
            Dim DS購読区分 As New DataSet
            '購読区分内容のテーブルを作る
            Dim DS購読区分内容 As New DataSet
            '購読内容の購読区分テーブルを作る
            Dim DS購読内容_購読区分 As New DataSet
            '購読内容の機関紙IDのテーブルを作る
            Dim DS購読内容_機関紙ID As New DataSet

            '機関紙IDリストを作る
            Dim 機関紙IDList As New List(Of Byte)
            '機関紙名リストを作る
            Dim 機関紙名List As New List(Of String)
            '購読区分リストを作る
            Dim 購読区分List As New List(Of Byte)
            '購読区分内容リストを作る
            Dim 購読区分内容List As New List(Of String)
            '購読内容の購読区分リストを作る
            Dim 購読内容_購読区分List As New List(Of Byte)
            '購読内容の機関紙IDリストを作る
            Dim 購読内容_機関紙ID_List As New List(Of Byte)

            'WHERE指定を作る
            Dim sqlstr_Where As String = ""

            '機関紙購読区分分割で抽出するタイプ
            If 機関紙購読区分分割ラジオボタン.IsChecked Then

                'フォルダダイアログボックスを開く処理
                Dim FolderDlg As New System.Windows.Forms.FolderBrowserDialog
                Dim Ret As System.Windows.Forms.DialogResult
                FolderDlg.Description = "保存するフォルダを指定してください。"
                FolderDlg.RootFolder = Environment.SpecialFolder.Desktop
                FolderDlg.ShowNewFolderButton = True
                ' ShowDialog blocks until the user closes the dialog; any result other than OK
                ' ends the handler without touching the database or the controls.
                Ret = FolderDlg.ShowDialog()

                'OKを押したら処理始める
                If Ret = System.Windows.Forms.DialogResult.OK Then

                    'フォルダに中身があるかを検査
                    Dim DirPath As String = FolderDlg.SelectedPath
                    ' Any stops at the first entry found; both files and subfolders count, so a
                    ' folder holding only a subfolder still triggers the confirmation.
                    Dim FileExists As Boolean = System.IO.Directory.EnumerateFileSystemEntries(DirPath).Any

                    'フォルダに中身があればメッセージ表示
                    If FileExists Then

                        ' Only a Yes result lets the export go on; every other result leaves 処理続行
                        ' False and nothing is written.
                        If DRTClass.UpdateFileMsg() = Windows.MessageBoxResult.Yes Then
                            処理続行 = True
                        Else
                            処理続行 = False
                        End If

                    End If

                    If 処理続行 Then

                        'OleDb接続開始
                        Using C As New OleDb.OleDbConnection(Me.ConnectionString)
                            ' One connection stays open for all lookups and per-ID queries; the
                            ' Using block closes it even when an exception escapes to the outer
                            ' Catch.
                            C.Open()

                            ' The command must point at the open connection before DA uses it as
                            ' its SelectCommand.
                            Cmd.Connection = C

                            '紙誌_機関紙IDテーブルを作る
                            Cmd.CommandText = "SELECT 機関紙ID FROM 紙誌"
                            DA.SelectCommand = Cmd
                            ' The DataSet row count of this table later sets the outer loop bound
                            ' and PB.Maximum, while the reader below runs the same SELECT again to
                            ' build the byte list of IDs, skipping NULLs.
                            DA.Fill(DS機関紙ID, "紙誌_機関紙IDテーブル")

                            ' GetByte expects a byte-typed column; any other type raises
                            ' InvalidCastException, which ends the whole export through the outer
                            ' Catch.
                            Dim DR As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR.Read
                                If DR.IsDBNull(0) = False Then
                                    機関紙IDList.Add(DR.GetByte(0)) 'Getxxx(右に?列目をindex(位置指定子))で読み取る
                                End If
                            Loop
                            ' Closed before the shared command is given new text and run again.
                            DR.Close()

                            '機関紙名テーブルを作る
                            Cmd.CommandText = "SELECT 機関紙名 FROM 紙誌"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS機関紙名, "機関紙名テーブル")

                            'ファイル名リスト開始（いったん空）
                            機関紙名List.Add("")

                            ' Because an empty entry was added first, names sit at index 1 onward,
                            ' so the name for 機関紙IDList(k) is read as 機関紙名List(k + 1). Each name
                            ' passes through DRTClass.ファイル名変換 with "〓" before it is used in a file
                            ' path.
                            Dim DR2 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR2.Read
                                If DR2.IsDBNull(0) = False Then

                                    '半角を全角に変換
                                    機関紙名List.Add(DRTClass.ファイル名変換(DR2.GetString(0), "〓"))

                                End If
                            Loop
                            DR2.Close()

                            '購読区分テーブルを作る
                            Cmd.CommandText = "SELECT 購読区分 FROM 購読区分"
                            DA.SelectCommand = Cmd
                            ' The 購読区分 values read next are indexed by z, one sheet per value, in
                            ' the order the table returns them.
                            DA.Fill(DS購読区分, "購読区分_購読区分テーブル")

                            Dim DR4 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR4.Read
                                If DR4.IsDBNull(0) = False Then
                                    購読区分List.Add(DR4.GetByte(0)) 'Getxxx(右に?列目をindex(位置指定子))で読み取る
                                End If
                            Loop
                            DR4.Close()

                            '購読区分内容テーブルを作る
                            Cmd.CommandText = "SELECT 購読区分内容 FROM 購読区分"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS購読区分内容, "購読区分_購読区分内容テーブル")

                            ' Each 購読区分内容 goes through DRTClass.シート名変換 with "〓" and is later
                            ' joined to its 購読区分 number to form a sheet name.
                            Dim DR5 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR5.Read
                                If DR5.IsDBNull(0) = False Then

                                    '半角を全角に変換
                                    購読区分内容List.Add(DRTClass.シート名変換(DR5.GetString(0), "〓"))

                                End If
                            Loop
                            DR5.Close()

                            '購読内容の購読区分テーブルを作る
                            Cmd.CommandText = "SELECT 購読区分 FROM 購読内容"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS購読内容_購読区分, "購読内容_購読区分テーブル")

                            Dim DR6 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR6.Read
                                If DR6.IsDBNull(0) = False Then
                                    購読内容_購読区分List.Add(DR6.GetByte(0)) 'Getxxx(右に?列目をindex(位置指定子))で読み取る
                                End If
                            Loop
                            DR6.Close()

                            '購読内容の機関紙IDテーブルを作る
                            Cmd.CommandText = "SELECT 機関紙ID FROM 購読内容"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS購読内容_機関紙ID, "購読内容_機関紙IDテーブル")

                            ' This list is only used for membership tests: a 機関紙ID gets a workbook
                            ' only if it occurs at least once in 購読内容.
                            Dim DR7 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR7.Read
                                If DR7.IsDBNull(0) = False Then
                                    購読内容_機関紙ID_List.Add(DR7.GetByte(0)) 'Getxxx(右に?列目をindex(位置指定子))で読み取る
                                End If
                            Loop
                            DR7.Close()

                            '最終保存回数と上書き保存回数を０にする
                            Me.総保存回数 = 0
                            Me.上書き保存回数 = 0
                            ' New lists are assigned rather than cleared; together with the zeroed
                            ' counters above, the summary covers only this run.
                            Me.保存ファイル名リスト = New List(Of String)
                            Me.保存状態リスト = New List(Of String)


                            '----------------------------------------------------

                            '取り出し開始
                            取り出しボタンクリック後()


                            '一括の時用
                            機関紙名List(0) = "機関紙なし"

                            'ファイル全体に対してのループ
                            PB.Maximum = DS機関紙ID.Tables(0).Rows.Count
                            ' k walks 機関紙IDList in step with the outer loop; z walks 購読区分List and
                            ' is reset for every workbook.
                            Dim k As Integer = 0
                            Dim z As Integer = 0

                            ' One workbook is attempted per row of the 紙誌 ID table, each in a
                            ' fresh ExcelPackage.
                            For i = 0 To DS機関紙ID.Tables(0).Rows.Count - 1

                                'エクセルシート初期設定
                                Dim ExPack As New ExcelPackage

                                'シートの数だけ行う
                                Dim sheet As ExcelWorksheet
                                Dim Filename As String = ""
                                Dim shortname As String = ""
                                ' Restarting z makes each workbook's sheets begin from the first
                                ' 購読区分.
                                z = 0

                                ' One pass per 購読区分; every query that returns rows adds one sheet
                                ' to the current package.
                                For j = 0 To DS購読区分.Tables(0).Rows.Count - 1

                                    'Doevents
                                    DRTClass.UIUpdate()
                                    'プログレスバー更新
                                    PB.Value = i + 1
                                    ' Percentage of IDs processed, rounded; for example with 4
                                    ' IDs, i = 0 gives 1 / 4 * 100 = "25%" and i = 3 gives "100%".
                                    ' It runs inside the inner loop, so the same value is set once
                                    ' per 購読区分.
                                    lblPB.Content = Math.Round((PB.Value / (DS機関紙ID.Tables(0).Rows.Count) * 100)).ToString + "%"


                                    '機関紙IDが存在すればif文実行
                                    If 購読内容_機関紙ID_List.Contains(機関紙IDList(k)) Then

                                        ' Reached only when the ID occurs in 購読内容; otherwise the
                                        ' Else below leaves the 購読区分 loop at once, Filename stays
                                        ' empty and no file is saved. For ID 5 and 購読区分 2 the
                                        ' clause reads " WHERE 購読内容.機関紙ID = 5 AND 購読内容.購読区分 = 2".
                                        sqlstr_Where = " WHERE 購読内容.機関紙ID = " & 機関紙IDList(k) & " AND 購読内容.購読区分 = " & 購読区分List(z)

                                        '集合写像のSQL文---------------------------------------------------------------------------
                                        Dim sqlstr As String = "SELECT " & DRTClass.CS基本台帳 & DRTClass.CS購読内容 &
                                                " FROM (((" & DRTClass.IJ市町村コード & DRTClass.IJ購読内容 &
                                                sqlstr_Where & " ORDER BY 基本台帳２.名前ID"

                                        'DBに照合をする
                                        DA = New OleDbDataAdapter(sqlstr, C)

                                        'DataTableに取り込む

                                        DT.Clear()
                                        ' Fill uses the connection that is already open; the rows
                                        ' replace those removed by the Clear above.
                                        DA.Fill(DT)

                                        'テーブルに情報があればif文実行

                                        If DT.Rows.Count > 0 Then

                                            'ファイル名リスト
                                            Dim dtmnow As DateTime = DateTime.Now
                                            ' "ddd" gives the current culture's abbreviated
                                            ' weekday name, so the stamp is eight date digits
                                            ' followed by that name in parentheses; it is
                                            ' recomputed for each sheet that has rows.
                                            Dim dtmstr As String = dtmnow.ToString("yyyyMMdd(ddd)")

                                            ' Path = chosen folder + "\機関紙情報_" + date stamp + "_"
                                            ' + ID + "_" + converted name, with the name taken
                                            ' from k + 1 because of the leading entry.
                                            Dim Filepath As String = FolderDlg.SelectedPath & "\機関紙情報_" & dtmstr & "_" & 機関紙IDList(k).ToString & "_" & 機関紙名List(k + 1)
                                            'ファイルパス一旦代入
                                            If Filepath.Length > 212 Then
                                                ' Cutting at 212 characters before ".xlsx" is
                                                ' appended keeps the full path at most 217
                                                ' characters; shortname below is built from the
                                                ' uncut parts.
                                                Filepath = Filepath.Remove(212)
                                            End If
                                            'ファイル名リスト
                                            Filename = Filepath & ".xlsx"
                                            'ショートネームファイル名リスト
                                            shortname = "機関紙情報_" & dtmstr & "_" & 機関紙IDList(k).ToString & "_" & 機関紙名List(k + 1) & ".xlsx"
                                            'シートの名前
                                            Dim SheetName As String = 購読区分List(z) & "_" & 購読区分内容List(z)

                                            '新しいシートを設定
                                            sheet = ExPack.Workbook.Worksheets.Add(SheetName)

                                            '見出しを書き込む
                                            For col = 0 To DT.Columns.Count() - 1
                                                ' Row 1 holds the column names and data starts at
                                                ' row 2, because ExcelPackage cell indexes start at
                                                ' 1.
                                                sheet.Cells(1, col + 1).Value = DT.Columns(col).ColumnName
                                            Next

                                            'Excelに書き込む
                                            For row = 0 To DT.Rows.Count() - 1
                                                For col = 0 To DT.Columns.Count() - 1
                                                    ' Every value is written as text via ToString; a
                                                    ' DBNull field becomes an empty string.
                                                    sheet.Cells(row + 2, col + 1).Value = DT.Rows(row).ItemArray(col).ToString
                                                Next
                                            Next

                                            ' Only the local reference is dropped; the worksheet
                                            ' stays in ExPack.Workbook until the package is saved.
                                            sheet = Nothing

                                        End If
                                    Else
                                        '機関紙IDが存在しなければこの機関紙は保存しない
                                        Exit For
                                    End If

                                    'DataTableの消去
                                    DT.Clear()


                                    ' z advances even when the query returned no rows, so it stays
                                    ' equal to j and the next sheet uses the matching 購読区分.
                                    z += 1
                                Next

                                '機関紙IDが存在し、シートが書かれた時だけ保存する
                                If 購読内容_機関紙ID_List.Contains(機関紙IDList(k)) AndAlso Filename <> "" Then

                                    'Fileが存在していたら
                                    If IO.File.Exists(Filename) Then

                                        'Fileが存在していても開いていなければ
                                        Try

                                            'エクセルワークシートに情報を追加し保存

                                            Dim fi As New System.IO.FileInfo(Filename)
                                            ' Reached only when at least one sheet was written. If
                                            ' the existing file cannot be overwritten, the
                                            ' exception is caught here, ErrorFlag is set, a
                                            ' message is shown and the loop goes on with the next
                                            ' ID.
                                            ExPack.SaveAs(fi)

                                            保存状態リスト.Add("上書き")
                                            上書き保存回数 += 1

                                        Catch ex As Exception
                                            '存在していて開いていたら

                                            ErrorFlag = True

                                            '保存できなかったことをメッセージで伝える
                                            MessageBox.Show(Filename & vbCrLf & "同名のExcelファイルが開いています。" & vbCrLf &
                                                            "Excelファイルを閉じてから取り出してください。", "上書きエラー")

                                        End Try


                                    Else
                                        'エクセルワークシートに情報を追加し保存

                                        Dim fi As New System.IO.FileInfo(Filename)
                                        ' This new-file save has no local Try, so a failure here
                                        ' goes to the outer Catch and ends the whole export.
                                        ExPack.SaveAs(fi)

                                        保存状態リスト.Add("新規")

                                    End If


                                    保存ファイル名リスト.Add(shortname)
                                    総保存回数 += 1

                                End If

                                ' The package for this ID is dropped; the next iteration creates a
                                ' fresh one, so sheets never mix between workbooks.
                                ExPack = Nothing
                                ' k advances once per outer iteration on every path, keeping it
                                ' aligned with i.
                                k += 1


                            Next

                            ' 処理続行 is always True inside this block, so only ErrorFlag decides
                            ' whether the summary appears.
                            If ErrorFlag = False And 処理続行 = True Then
                                Dim preWindow As New PreservationWindow()
                                'To PreservationWindow
                                preWindow.保存ファイル名リスト = 保存ファイル名リスト
                                preWindow.保存状態リスト = 保存状態リスト
                                preWindow.総保存回数 = 総保存回数
                                preWindow.上書き保存回数 = 上書き保存回数

                                ' ShowDialog blocks, so the controls stay disabled until the
                                ' summary window is closed and 取り出しボタンクリック前 runs.
                                preWindow.ShowDialog()
                            End If

                            '取り出し完了
                            取り出しボタンクリック前()

                        End Using
                    End If

                End If

            ElseIf 機関紙分割ラジオボタン.IsChecked Then

                'フォルダダイアログボックスを開く処理
                Dim FolderDlg As New System.Windows.Forms.FolderBrowserDialog
                Dim Ret As System.Windows.Forms.DialogResult
                FolderDlg.Description = "保存するフォルダを指定してください。"
                FolderDlg.RootFolder = Environment.SpecialFolder.Desktop
                FolderDlg.ShowNewFolderButton = True
                Ret = FolderDlg.ShowDialog()

                'OKを押したら処理始める
                If Ret = System.Windows.Forms.DialogResult.OK Then

                    'フォルダに中身があるかを検査
                    Dim DirPath As String = FolderDlg.SelectedPath
                    ' Same folder check as the first mode; a folder holding only subfolders also
                    ' asks for confirmation.
                    Dim FileExists As Boolean = System.IO.Directory.EnumerateFileSystemEntries(DirPath).Any

                    'フォルダに中身があればメッセージ表示
                    If FileExists Then

                        If DRTClass.UpdateFileMsg() = Windows.MessageBoxResult.Yes Then
                            処理続行 = True
                        Else
                            処理続行 = False
                        End If

                    End If

                    If 処理続行 Then

                        'リストの取り出し処理（機関紙分割のみ使用）
                        Using C As New OleDb.OleDbConnection(Me.ConnectionString)
                            ' This mode reads only the 購読内容 IDs, the 紙誌 IDs and the names; no 購読区分
                            ' lists are needed because each workbook gets one sheet.
                            C.Open()

                            Cmd.Connection = C

                            '購読内容の機関紙IDテーブルを作る
                            Cmd.CommandText = "SELECT 機関紙ID FROM 購読内容"
                            DA.SelectCommand = Cmd
                            ' Fills the ID membership list first; the order of these lookups does
                            ' not matter, since each reader is closed before the next query.
                            DA.Fill(DS購読内容_機関紙ID, "購読内容_機関紙IDテーブル")

                            Dim DR7 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR7.Read
                                If DR7.IsDBNull(0) = False Then
                                    購読内容_機関紙ID_List.Add(DR7.GetByte(0)) 'Getxxx(右に?列目をindex(位置指定子))で読み取る
                                End If
                            Loop
                            DR7.Close()

                            '紙誌_機関紙IDテーブルを作る
                            Cmd.CommandText = "SELECT 機関紙ID FROM 紙誌"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS機関紙ID, "紙誌_機関紙IDテーブル")

                            Dim DR As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR.Read
                                If DR.IsDBNull(0) = False Then
                                    機関紙IDList.Add(DR.GetByte(0)) 'Getxxx(右に?列目をindex(位置指定子))で読み取る
                                End If
                            Loop
                            DR.Close()

                            '紙誌_機関紙名テーブルを作る
                            Cmd.CommandText = "SELECT 機関紙名 FROM 紙誌"
                            DA.SelectCommand = Cmd
                            DA.Fill(DS機関紙名, "機関紙名テーブル")

                            'ファイル名リスト開始（いったん空）
                            機関紙名List.Add("")

                            ' As in the first mode, the names start at index 1 after the empty
                            ' entry, so lookups use k + 1.
                            Dim DR2 As OleDbDataReader = Cmd.ExecuteReader()
                            Do While DR2.Read
                                If DR2.IsDBNull(0) = False Then

                                    '半角を全角に変換
                                    機関紙名List.Add(DRTClass.ファイル名変換(DR2.GetString(0), "〓"))

                                End If
                            Loop
                            DR2.Close()

                            '最終保存回数と上書き保存回数を０にする
                            Me.総保存回数 = 0
                            Me.上書き保存回数 = 0
                            Me.保存ファイル名リスト = New List(Of String)
                            Me.保存状態リスト = New List(Of String)

                            '----------------------------------------------------------

                            '取り出し開始
                            取り出しボタンクリック後()

                            '一括の時用
                            機関紙名List(0) = "機関紙なし"

                            'ファイル全体に対してのループ
                            PB.Maximum = DS機関紙ID.Tables(0).Rows.Count
                            ' k follows i through 機関紙IDList, advancing once per iteration on every
                            ' branch below.
                            Dim k As Integer = 0

                            ' Progress is updated once per 機関紙 here, not once per 購読区分 as in the
                            ' first mode.
                            For i = 0 To DS機関紙ID.Tables(0).Rows.Count - 1

                                'Doevents
                                DRTClass.UIUpdate()
                                PB.Value = i + 1
                                ' Same rounding as the first mode; for example with 3 IDs, i = 0
                                ' gives 33.33 rounded to "33%".
                                lblPB.Content = Math.Round((PB.Value / (DS機関紙ID.Tables(0).Rows.Count) * 100)).ToString + "%"

                                'エクセルシート初期設定
                                Dim ExPack As New ExcelPackage
                                Dim sheet As ExcelWorksheet
                                Dim Filename As String = ""
                                Dim shortname As String = ""

                                '機関紙IDが存在すればif文実行
                                If 購読内容_機関紙ID_List.Contains(機関紙IDList(k)) Then

                                    ' Only the 機関紙ID is filtered, e.g. " WHERE 購読内容.機関紙ID = 5", so
                                    ' rows for every 購読区分 of that ID land on the single "Sheet1".
                                    sqlstr_Where = " WHERE 購読内容.機関紙ID = " & 機関紙IDList(k)

                                    '集合写像のSQL文---------------------------------------------------------------------------
                                    Dim sqlstr As String = "SELECT " & DRTClass.CS基本台帳 & DRTClass.CS購読内容 &
                                            " FROM (((" & DRTClass.IJ市町村コード & DRTClass.IJ購読内容 &
                                            sqlstr_Where & " ORDER BY 基本台帳２.名前ID"

                                    'DBに照合をする
                                    DA = New OleDbDataAdapter(sqlstr, C)

                                    'DataTableに取り込む
                                    DT.Clear()
                                    ' The shared table was cleared just before, so only this ID's
                                    ' rows are written.
                                    DA.Fill(DT)

                                    ' When the query returns no rows, Filename stays empty and the
                                    ' GoTo below skips the save and the counters.
                                    If DT.Rows.Count > 0 Then

                                        'ファイル名リスト
                                        Dim dtmnow As DateTime = DateTime.Now
                                        Dim dtmstr As String = dtmnow.ToString("yyyyMMdd(ddd)")

                                        Dim Filepath As String = FolderDlg.SelectedPath & "\機関紙情報_" & dtmstr & "_" & 機関紙IDList(k).ToString & "_" & 機関紙名List(k + 1)
                                        'ファイルパス一旦代入
                                        If Filepath.Length > 212 Then
                                            Filepath = Filepath.Remove(212)
                                        End If
                                        'ファイル名リスト
                                        Filename = Filepath & ".xlsx"
                                        'ショートネームファイル名リスト
                                        shortname = "機関紙情報_" & dtmstr & "_" & 機関紙IDList(k).ToString & "_" & 機関紙名List(k + 1) & ".xlsx"
                                        'シートの名前
                                        Dim SheetName As String = "Sheet1"

                                        '新しいシートを設定
                                        sheet = ExPack.Workbook.Worksheets.Add(SheetName)

                                        '見出しを書き込む
                                        For col = 0 To DT.Columns.Count() - 1
                                            ' Column names go to row 1, and the data rows follow
                                            ' from row 2.
                                            sheet.Cells(1, col + 1).Value = DT.Columns(col).ColumnName
                                        Next

                                        'Excelに書き込む
                                        For row = 0 To DT.Rows.Count() - 1
                                            For col = 0 To DT.Columns.Count() - 1
                                                ' Values are written as strings, the same as in the
                                                ' first mode.
                                                sheet.Cells(row + 2, col + 1).Value = DT.Rows(row).ItemArray(col).ToString
                                            Next
                                        Next

                                        sheet = Nothing

                                    End If

                                    'DataTableの消去
                                    DT.Clear()

                                    ' The newspaper's query returned no rows, so there is no sheet
                                    ' and no path, and no file is saved.
                                    If Filename = "" Then GoTo 次の機関紙

                                    'Fileが存在していたら
                                    If IO.File.Exists(Filename) Then

                                        'Fileが存在していても開いていなければ
                                        Try

                                            'エクセルワークシートに情報を追加し保存

                                            Dim fi As New System.IO.FileInfo(Filename)
                                            ' An overwrite failure is caught here, sets ErrorFlag
                                            ' and shows the file name; the loop continues with the
                                            ' next ID.
                                            ExPack.SaveAs(fi)

                                            保存状態リスト.Add("上書き")
                                            上書き保存回数 += 1

                                        Catch ex As Exception
                                            '存在していて開いていたら

                                            ErrorFlag = True

                                            '保存できなかったことをメッセージで伝える
                                            MessageBox.Show(Filename & vbCrLf & "同名のExcelファイルが開いています。" & vbCrLf &
                                                            "Excelファイルを閉じてから取り出してください。", "上書きエラー")

                                        End Try


                                    Else

                                        'エクセルワークブックに情報を追加し保存
                                        Dim fi As New System.IO.FileInfo(Filename)
                                        ' The new-file save has no local Try; a failure here ends
                                        ' the export through the outer Catch.
                                        ExPack.SaveAs(fi)

                                        保存状態リスト.Add("新規")

                                    End If

                                    ' Drops this ID's package so the next iteration starts with a
                                    ' fresh workbook.
                                    ExPack = Nothing

                                    保存ファイル名リスト.Add(shortname)
                                    総保存回数 += 1
次の機関紙:
                                    ' The GoTo for an empty result jumps to this label, so k still
                                    ' advances and the next iteration reads the following ID.
                                    k += 1

                                Else

                                    ' An ID with no 購読内容 row is skipped without running any query.
                                    ExPack = Nothing

                                    ' Keeps k in step with i even for skipped IDs.
                                    k += 1

                                End If

                            Next

                            ' The summary is shown only when every overwrite in this run
                            ' succeeded.
                            If ErrorFlag = False And 処理続行 = True Then
                                Dim preWindow As New PreservationWindow()
                                'To PreservationWindow
                                preWindow.保存ファイル名リスト = 保存ファイル名リスト
                                preWindow.保存状態リスト = 保存状態リスト
                                preWindow.総保存回数 = 総保存回数
                                preWindow.上書き保存回数 = 上書き保存回数

                                preWindow.ShowDialog()
                            End If

                            '取り出し完了
                            取り出しボタンクリック前()

                        End Using

                    End If

                End If



            Else

                'フォルダダイアログボックスを開く処理
                Dim FolderDlg As New System.Windows.Forms.FolderBrowserDialog
                Dim Ret As System.Windows.Forms.DialogResult
                FolderDlg.Description = "保存するフォルダを指定してください。"
                FolderDlg.RootFolder = Environment.SpecialFolder.Desktop
                FolderDlg.ShowNewFolderButton = True
                Ret = FolderDlg.ShowDialog()

                'OKを押したら処理始める
                If Ret = System.Windows.Forms.DialogResult.OK Then

                    'フォルダに中身があるかを検査
                    Dim DirPath As String = FolderDlg.SelectedPath
                    Dim FileExists As Boolean = System.IO.Directory.EnumerateFileSystemEntries(DirPath).Any

                    'フォルダに中身があればメッセージ表示
                    If FileExists Then

                        If DRTClass.UpdateFileMsg() = Windows.MessageBoxResult.Yes Then
                            処理続行 = True
                        Else
                            処理続行 = False
                        End If

                    End If


                    If 処理続行 Then
                        ' The time is taken once, so the single workbook gets one fixed date
                        ' stamp.
                        Dim dtmnow As DateTime = DateTime.Now
                        Dim dtmstr As String = dtmnow.ToString("yyyyMMdd(ddd)")

                        '一括時に使う
                        'エクセルワークブック設定
                        Dim ExPack As New ExcelPackage
                        '総保存回数、上書き保存回数、保存ファイル名リスト、保存状態リストの初期化
                        Me.総保存回数 = 0
                        ' Counters and lists are reset before any database work, as in the other
                        ' modes.
                        Me.上書き保存回数 = 0
                        Me.保存ファイル名リスト = New List(Of String)
                        Me.保存状態リスト = New List(Of String)

                        '取り出し開始
                        取り出しボタンクリック後()

                        '一括処理
                        Using C As New OleDb.OleDbConnection(Me.ConnectionString)
                            ' Without a WHERE clause the query returns every joined row. The
                            ' connection is never opened here, so Fill opens it and closes it
                            ' again when done.
                            Using D As New OleDb.OleDbDataAdapter("SELECT " & DRTClass.CS基本台帳 & DRTClass.CS購読内容 &
                                        " FROM (((" & DRTClass.IJ市町村コード & DRTClass.IJ購読内容 &
                                        " ORDER BY 基本台帳２.名前ID", C)

                                ' Clears rows from any earlier export before the full fill.
                                DT.Clear()
                                D.Fill(DT)

                            End Using


                        End Using

                        '新しいシートを設定
                        Dim sheet As ExcelWorksheet = ExPack.Workbook.Worksheets.Add("Sheet1")

                        'ファイル全体に対してのループ
                        PB.Maximum = DT.Rows.Count - 1
                        ' PB.Maximum was set to the last row index so that the final row reaches
                        ' it; the header row written here uses the column names.
                        For j = 0 To DT.Columns.Count() - 1
                            sheet.Cells(1, j + 1).Value = DT.Columns(j).ColumnName

                        Next

                        For j = 0 To DT.Rows.Count() - 1

                            DRTClass.UIUpdate()
                            PB.Value = j
                            ' Percentage of rows written; for example with 5 rows, j = 2 gives 2 /
                            ' 4 * 100 = "50%". With one row the If supplies 1 to avoid dividing by
                            ' zero, giving "100%"; with no rows the loop does not run.
                            lblPB.Content = Math.Round((If(DT.Rows.Count = 1, 1, PB.Value / (DT.Rows.Count - 1)) * 100)).ToString + "%"
                            'Excelに書き込む
                            For i = 0 To DT.Columns.Count() - 1
                                ' Data rows start at sheet row 2, one cell per column, each
                                ' written as text.
                                sheet.Cells(j + 2, i + 1).Value = DT.Rows(j).ItemArray(i).ToString
                            Next

                        Next
                        ' The name is fixed apart from the date stamp, so no truncation is
                        ' applied; Filename below is the same name without the folder.
                        Dim Filepath As String = FolderDlg.SelectedPath & "\機関紙情報_" & dtmstr & "_名簿活用DB.xlsx"
                        Dim Filename As String = "機関紙情報_" & dtmstr & "_名簿活用DB.xlsx"

                        'ファイルが存在していれば
                        If IO.File.Exists(Filepath) Then

                            'ファイルが存在していても開いていなければ
                            Try

                                'エクセルワークシートに情報を追加し保存

                                Dim fi As New System.IO.FileInfo(Filepath)
                                ' An overwrite failure is caught here and sets ErrorFlag, which
                                ' stops the summary window from opening.
                                ExPack.SaveAs(fi)

                                保存状態リスト.Add("上書き")
                                上書き保存回数 += 1

                            Catch ex As Exception
                                '存在していて開いていたら

                                ErrorFlag = True

                                '保存できなかったことをメッセージで伝える
                                MessageBox.Show(Filepath & vbCrLf & "同名のExcelファイルが開いています。" & vbCrLf &
                                                "Excelファイルを閉じてから取り出してください。", "上書きエラー")

                            End Try

                        Else

                            'エクセルワークシートに情報を追加し保存

                            Dim fi As New System.IO.FileInfo(Filepath)
                            ' A failure while creating the new file goes to the outer Catch.
                            ExPack.SaveAs(fi)

                            保存状態リスト.Add("新規")

                        End If

                        ' Only the references are dropped; the workbook has already been written
                        ' by SaveAs.
                        sheet = Nothing

                        ExPack = Nothing

                        保存ファイル名リスト.Add(Filename)

                        総保存回数 += 1

                        ' This mode saves at most one file, so the summary shows a single entry
                        ' when ErrorFlag is False.
                        If ErrorFlag = False And 処理続行 = True Then
                            Dim preWindow As New PreservationWindow()
                            'To PreservationWindow
                            preWindow.保存ファイル名リスト = 保存ファイル名リスト
                            preWindow.保存状態リスト = 保存状態リスト
                            preWindow.総保存回数 = 総保存回数
                            preWindow.上書き保存回数 = 上書き保存回数

                            preWindow.ShowDialog()
                        End If

                        '取り出し完了
                        取り出しボタンクリック前()

                    End If
                End If

            End If

        Catch ex As Exception


            'エラー時ログ処理
            DRTClass.ログ出力(ex)

            'エラー時メッセージ表示
            DRTClass.エラー表示(ex)

            エラー時復旧()
            ' Marks the run as failed after エラー時復旧 has re-enabled the controls that 取り出しボタンクリック後
            ' disabled; any open connection has already been closed by its Using block.
            ErrorFlag = True

            ' Leaves the handler; nothing after the Try block needs to run.
            Exit Sub

        End Try


    End Sub


    ''' <summary>
    ''' 戻るボタンクリック時発生するイベント
    ''' </summary>
    ''' <param name="sender">イベントを呼び出したオブジェクト</param>
    ''' <param name="e">イベント時のパラメータが格納されたオブジェクト</param>
    ''' <remarks></remarks>
    Private Sub 戻るボタン_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles 戻るボタン.Click


        ' Creating or showing MainWindow can throw; such an error is logged and shown, and this
        ' window stays open.
        Try

            ' A new MainWindow is created each time and receives only DBfilePath from this window.
            Dim MW As New MainWindow

            'To MainWindow
            MW.DBfilePath = Me.DBfilePath

            ' Show runs before Close, so another window is already open when this one closes.
            MW.Show()
            Me.Close()

        Catch ex As Exception

            'エラー時ログ処理
            DRTClass.ログ出力(ex)

            'エラー時メッセージ表示
            DRTClass.エラー表示(ex)

            ' Leaves the handler after reporting, with this window still open.
            Exit Sub

        End Try

    End Sub

#End Region

#Region "メソッド"

    ''' <summary>
    ''' 取り出しボタンクリック前
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub 取り出しボタンクリック前()

        ' Resets the value and range to 0–100 and hides both PB and lblPB, undoing what
        ' 取り出しボタンクリック後 showed.
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Windows.Visibility.Hidden
        lblPB.Visibility = Windows.Visibility.Hidden

        機関紙購読区分分割ラジオボタン.IsEnabled = True
        機関紙分割ラジオボタン.IsEnabled = True
        一括ラジオボタン.IsEnabled = True
        ' All five controls disabled during the export are enabled again, so a new export or going
        ' back is possible.
        Excel出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True

    End Sub

    ''' <summary>
    ''' 取り出しボタンクリック後
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub 取り出しボタンクリック後()

        'PB初期化
        PB.Visibility = Me.Visibility
        ' PB and lblPB take the window's own Visibility, which is Visible while the window is on
        ' screen; the label text is cleared before the first percentage.
        lblPB.Content = ""
        lblPB.Visibility = Me.Visibility

        機関紙購読区分分割ラジオボタン.IsEnabled = False
        機関紙分割ラジオボタン.IsEnabled = False
        一括ラジオボタン.IsEnabled = False
        ' Disabling the mode choices and both buttons stops a second export or navigation from
        ' starting while DRTClass.UIUpdate lets events run during the loops.
        Excel出力ボタン.IsEnabled = False
        戻るボタン.IsEnabled = False

    End Sub

    ''' <summary>
    ''' エラー時の復旧
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub エラー時復旧()

        ' Same reset as 取り出しボタンクリック前, called from the outer Catch so a failed export does not
        ' leave the controls disabled.
        PB.Value = 0
        PB.Minimum = 0
        PB.Maximum = 100
        PB.Visibility = Windows.Visibility.Hidden
        lblPB.Visibility = Windows.Visibility.Hidden

        機関紙購読区分分割ラジオボタン.IsEnabled = True
        機関紙分割ラジオボタン.IsEnabled = True
        一括ラジオボタン.IsEnabled = True
        ' Enables the export button again so another export can be attempted after the error.
        Excel出力ボタン.IsEnabled = True
        戻るボタン.IsEnabled = True

    End Sub

#End Region


End Class
