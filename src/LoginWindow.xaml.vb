Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows.Interop

Partial Public Class LoginWindow

    ''' <summary>
    ''' Only the Initialized handler sets this, when the file dialog is dismissed without a valid
    ''' pair of files. The creator reads it straight after construction.
    ''' </summary>
    Private _Canceled As Boolean = False
    Public Property Canceled As Boolean
        Get
            Return _Canceled
        End Get
        Protected Set(ByVal value As Boolean)
            _Canceled = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps this WPF window's handle so the WinForms file dialog and message boxes can be given it
    ''' as their owner.
    ''' </summary>
    Private _NativeWindow As New System.Windows.Forms.NativeWindow
    Protected ReadOnly Property NativeWindow As System.Windows.Forms.NativeWindow
        Get
            Return _NativeWindow
        End Get
    End Property

    Public Property DBfilePath As String = ""
    ''' <summary>
    ''' The standard install folder is checked first; it is replaced by the folder the user picks in
    ''' the file dialog.
    ''' </summary>
    Private Property DirectoryPath As String = "C:\DRAMETRO\名簿活用V2\"
    Private Property V2filePath As String = ""

    ''' <summary>
    ''' The connection always opens the V2 file, which holds the Login table. DBfilePath is not used
    ''' for login and is only passed on to MainWindow.
    ''' </summary>
    Private ReadOnly Property ConStr As String
        Get
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", V2filePath, DBPassword)
        End Get
    End Property

    Public Property DBPassword As String = "<DB_PASSWORD>"

    Private Sub LoginWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try
            NativeWindow.AssignHandle(New WindowInteropHelper(System.Windows.Window.GetWindow(Me)).Handle)

            DBfilePath = System.IO.Path.Combine(DirectoryPath, "名簿活用DB.mdb")
            V2filePath = System.IO.Path.Combine(DirectoryPath, "名簿活用V2.mdb")
            ' Both files must exist in the same folder; if either is missing, the user is asked to
            ' locate them.
            If IO.File.Exists(DBfilePath) AndAlso IO.File.Exists(V2filePath) Then
                'fileは存在する

            Else

                'ファイル選択
                Dim OFD As New System.Windows.Forms.OpenFileDialog
                OFD.InitialDirectory = Environment.GetEnvironmentVariable("SystemDrive")
                OFD.Filter = "Accessファイル(*.mdb)|*.mdb"
                OFD.Title = "名簿活用DB.mdb または 名簿活用V2.mdbを選択してください。"
                System.Windows.Forms.MessageBox.Show(NativeWindow, "名簿活用ソフトが標準の場所に見つかりませんでした。" & vbCrLf &
                                "名簿活用DB.mdb または 名簿活用V2.mdbを選択してください。" & vbCrLf &
                                "2つのファイルが同じフォルダにある必要があります。", "ファイル選択について")
                ' Repeats until a valid pair is found or the dialog is cancelled. Return leaves
                ' the whole handler with Canceled still False.
                While OFD.ShowDialog(NativeWindow) = System.Windows.Forms.DialogResult.OK
                    Dim selectFileName As String = IO.Path.GetFileName(OFD.FileName)
                    DirectoryPath = System.IO.Path.GetDirectoryName(OFD.FileName)
                    OFD.InitialDirectory = DirectoryPath
                    ' Either file name can be picked, and both branches build the same pair of
                    ' paths, checking only the other file. For example, picking D:\data\名簿活用V2.mdb
                    ' gives DirectoryPath D:\data and DBfilePath D:\data\名簿活用DB.mdb, and the loop
                    ' returns if that DB file exists.
                    If selectFileName.Equals("名簿活用DB.mdb", StringComparison.OrdinalIgnoreCase) Then
                        DBfilePath = OFD.InitialDirectory & "\名簿活用DB.mdb"
                        V2filePath = System.IO.Path.Combine(DirectoryPath, "名簿活用V2.mdb")
                        If IO.File.Exists(V2filePath) Then
                            Return
                        End If
                    ElseIf selectFileName.Equals("名簿活用V2.mdb", StringComparison.OrdinalIgnoreCase) Then
                        DBfilePath = OFD.InitialDirectory & "\名簿活用DB.mdb"
                        V2filePath = System.IO.Path.Combine(DirectoryPath, "名簿活用V2.mdb")
                        If IO.File.Exists(DBfilePath) Then
                            Return
                        End If
                    End If
                    ' Reached for any other file name, or when the matching file is missing from
                    ' the chosen folder.
                    System.Windows.Forms.MessageBox.Show(NativeWindow, "選択されたファイルが違います。" & vbCrLf &
                                "名簿活用DB.mdb または 名簿活用V2.mdbを選択してください。" & vbCrLf &
                                "2つのファイルが同じフォルダにある必要があります。", "ファイル選択について")
                End While
                ' The dialog was cancelled, so Canceled is set and Close is called before the
                ' window is ever shown.
                Canceled = True
                Me.Close()
            End If
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        Finally

        End Try
    End Sub

    Private Sub LoginWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLogin.Click

        '//// テキストボックスとパスワードボックスに入力されたユーザIDとパスワード取得
        Dim userId As String = Trim(Me.TextBox1.Text)
        Dim password As String = Trim(Me.PasswordBox1.Password)

        '//// IDかパスワードの入力に空白がある場合ログインフォーム再表示
        If userId.Equals("") Or password.Equals("") Then

            System.Windows.Forms.MessageBox.Show(NativeWindow, "IDかパスワードが間違っています。", "ログインについて")
            Exit Sub

        End If

        Try
            '//// データベースに接続
            Using DBConnection As New OleDb.OleDbConnection(ConStr)
                DBConnection.Open()

                '//// コマンドオブジェクト生成
                Dim DBCommand As OleDb.OleDbCommand
                DBCommand = New OleDb.OleDbCommand
                DBCommand.Connection = DBConnection

                '//// クエリー文字列設定
                '//// テーブルからログイン情報の一覧を取得する
                DBCommand.CommandText = "SELECT * FROM [Login] WHERE [id] = @Id"
                ' OleDb binds parameters by position, so this single value fills the one
                ' placeholder in the query.
                DBCommand.Parameters.AddWithValue("@Id", userId)


                '//// データリーダーオブジェクト生成
                Using DBDataReader As OleDb.OleDbDataReader = DBCommand.ExecuteReader()

                    '//// データ取得
                    If (DBDataReader.HasRows) Then

                        '//// データセット
                        DBDataReader.Read()
                        ' The password is read from column index 1 of the first matching row only,
                        ' so the Login table's second column must hold the password. A null value
                        ' there makes GetString throw, and the Catch block handles it.
                        Dim DBpass As String = DBDataReader.GetString(1)

                        '//// ログイン認証
                        If (password.Equals(DBpass)) Then

                            '//// サブフォームへ
                            Dim MW As New MainWindow
                            ' The main window receives the DB file path, while this window keeps
                            ' using only the V2 file.
                            MW.DBfilePath = DBfilePath
                            MW.Show()
                            Me.Close()

                        Else

                            System.Windows.Forms.MessageBox.Show(NativeWindow, "IDかパスワードが間違っています。", "ログインについて")
                            Exit Sub

                        End If

                    Else

                        ' An unknown ID gets the same message as a wrong password.
                        System.Windows.Forms.MessageBox.Show(NativeWindow, "IDかパスワードが間違っています。", "ログインについて")
                        Exit Sub

                    End If

                End Using

            End Using

        Catch ex As Exception

            ' Errors opening the database or reading it are logged and shown, and the login window
            ' stays open so the user can try again.
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)

        End Try

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Try
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        Finally

        End Try
    End Sub


End Class
