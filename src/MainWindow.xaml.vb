' Loads the roster database when the window opens, fills the grid with its first rows and disables
' the navigation buttons whose source tables are empty. All queries share one OleDbConnection
' built from ConnectionString, so DBfilePath must be set before the window loads. Each of the six
' navigation buttons hands the same DBfilePath to the window it opens and then closes this one.
' Errors in every handler are passed to DRTClass.ログ出力 and then to DRTClass.エラー表示.
Imports System.Data.OleDb
Imports System.Windows
Public Class MainWindow
    ''' <summary>
    ''' Set by the caller before the window loads. It is read on every ConnectionString access and
    ''' handed on to each child window.
    ''' </summary>
    Property DBfilePath As String
    Public ReadOnly Property ConnectionString As String
        Get
            ' Rebuilt on every read from the Jet 4.0 provider, the file path and the password, so
            ' a change to either property takes effect on the next connection.
            Return String.Format("Provider=Microsoft.Jet.OLEDB.4.0;" &
            "Data Source={0};" &
            "Jet OLEDB:Database Password={1}",
            DBfilePath, DBPassword)
        End Get
    End Property
    Property DBPassword As String = "<DB_PASSWORD>"

    ''' <summary>
    ''' The connection is never opened explicitly. Each DataAdapter.Fill opens it if it is closed
    ''' and closes it again afterwards, so the queries run one by one in the order written.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Dim DSID As New DataSet 'データ参照用のデータセット
            Dim DSDate As New DataSet 'データ参照用のデータセット
            Dim DS As New DataSet 'データ参照用のデータセット
            Dim DSElection As New DataSet 'データ参照用のデータセット
            Dim DSOrgan As New DataSet 'データ参照用のデータセット
            Dim DSBelong As New DataSet 'データ参照用のデータセット

            Using con As New OleDbConnection(ConnectionString)

                ' Only the row count of this ID list is used, to decide whether the roster is
                ' empty.
                Using Command As New OleDbCommand("SELECT 名前ID FROM 基本台帳２", con)

                    '再利用できるデータセットにデータがない時の条件資料
                    'SELECT文にてコマンドを全取得
                    Using da As New OleDbDataAdapter(Command)

                        'データアダプとでデータセットを満たす
                        da.Fill(DSID, "基本IDテーブル")

                    End Using

                End Using

                '最初に名簿が1件も登録されていないときの条件分岐。
                If DSID.Tables(0).Rows.Count = 0 Then
                    サンプルコメント.Visibility = Visibility.Hidden
                    最終更新日.Visibility = Visibility.Hidden
                    基本情報ボタン.IsEnabled = False
                    筆まめボタン.IsEnabled = False
                    ' The date lookup is skipped here, but the grid and the three table checks
                    ' below still run.
                    MessageBox.Show("名簿が1件も登録されていません", "名簿活用DBについて")
                Else
                    '基本台帳にてレコードの更新日をテキストボックスに表示する参照コマンド
                    Using Command As New OleDbCommand("SELECT MAX(更新日) FROM 基本台帳２", con)

                        '再利用できるデータセットにデータがない時の条件資料
                        'SELECT文にてコマンドを全取得
                        Using da As New OleDbDataAdapter(Command)

                            'データアダプとでデータセットを満たす
                            da.Fill(DSDate, "更新日テーブル")

                        End Using

                    End Using

                    '更新日テーブルを参照し、レコードを定義
                    Dim dr As DataRow = DSDate.Tables("更新日テーブル").Rows(0)
                    '更新日テーブルのレコードが空の時の条件分岐
                    If dr.IsNull(0) = True Then
                        最終更新日.Text = ""

                        '更新日テーブルのレコードにデータが入っている時
                    Else
                        ' MAX over an empty column returns one row holding DBNull, and the branch
                        ' above already handles that case.
                        Dim result As String = dr.Item(0).ToString()
                        ' Keeps the first ten characters, so a value shaped like "yyyy/MM/dd
                        ' hh:mm:ss" becomes "yyyy/MM/dd". A string shorter than ten characters
                        ' throws here and ends up in the Catch below.
                        Dim shortdate As String = result.Remove(10)
                        最終更新日.Text = "最終更新日：" & shortdate

                    End If

                End If
                '基本台帳にて参照コマンド
                Using cm As New OleDbCommand("SELECT TOP 100 " & DRTClass.CS基本台帳 & " FROM " & DRTClass.IJ市町村コード & " ORDER BY 基本台帳２.名前ID", con)

                    '再利用できるデータセットにデータがない時の条件資料
                    'SELECT文にてコマンドを全取得
                    Using da As New OleDbDataAdapter(cm)

                        'データアダプとでデータセットを満たす
                        da.Fill(DS, "基本台帳テーブル")

                    End Using

                End Using
                'データビュークラス型の変数にて、部分的な表示を作成
                Dim dv As New DataView(DS.Tables("基本台帳テーブル"))
                'DataGridのセルの影響を受けず、表示項目が増えた時のDBの表示項目も実行する。
                DG.ItemsSource = dv

                ' As with the two checks after it, only whether this ID table has any rows
                ' matters; the IDs themselves are never read.
                Using Command As New OleDbCommand("SELECT 選対ID FROM 選対", con)

                    '再利用できるデータセットにデータがない時の条件資料
                    'SELECT文にてコマンドを全取得
                    Using da As New OleDbDataAdapter(Command)

                        'データアダプとでデータセットを満たす
                        da.Fill(DSElection, "選挙テーブル")

                    End Using

                End Using

                ' Tables(0) is the single table that Fill created. If it is empty, the title
                ' element is made visible and the election button is disabled.
                If DSElection.Tables(0).Rows.Count = 0 Then
                    選挙情報のタイトル.Visibility = Visibility.Visible
                    選挙情報ボタン.IsEnabled = False
                End If

                Using Command As New OleDbCommand("SELECT 機関紙ID FROM 購読内容", con)

                    '再利用できるデータセットにデータがない時の条件資料
                    'SELECT文にてコマンドを全取得
                    Using da As New OleDbDataAdapter(Command)

                        'データアダプとでデータセットを満たす
                        da.Fill(DSOrgan, "機関紙テーブル")

                    End Using

                End Using

                ' Same rule for the organ table and its button.
                If DSOrgan.Tables(0).Rows.Count = 0 Then
                    機関紙情報のタイトル.Visibility = Visibility.Visible
                    機関紙情報ボタン.IsEnabled = False
                End If

                Using Command As New OleDbCommand("SELECT 組織ID FROM 組織台帳", con)

                    '再利用できるデータセットにデータがない時の条件資料
                    'SELECT文にてコマンドを全取得
                    Using da As New OleDbDataAdapter(Command)

                        'データアダプとでデータセットを満たす
                        da.Fill(DSBelong, "組織テーブル")

                    End Using

                End Using

                ' Same rule for the organization table and the affiliation button.
                If DSBelong.Tables(0).Rows.Count = 0 Then
                    所属情報のタイトル.Visibility = Visibility.Visible
                    所属情報ボタン.IsEnabled = False
                End If
            End Using


        Catch ex As Exception
            ' Any failure skips the remaining loading steps, and controls already changed keep
            ' their new state.
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This handler and the five after it follow one pattern: copy DBfilePath, show the new window,
    ''' then close this one.
    ''' </summary>
    Private Sub 基本情報ボタン_Click(sender As Object, e As RoutedEventArgs) Handles 基本情報ボタン.Click
        Try
            '基本ウィンドウの起動
            Dim bw As New BasicWindow
            bw.DBfilePath = Me.DBfilePath
            bw.Show()
            ' Close runs only after Show returns. If constructing or showing the new window
            ' throws, this window stays open and the error is reported.
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)

        End Try
    End Sub

    Private Sub 選挙情報ボタン_Click(sender As Object, e As RoutedEventArgs) Handles 選挙情報ボタン.Click
        Try
            '選挙ウィンドウの起動
            Dim ew As New ElectionWindow
            ew.DBfilePath = Me.DBfilePath
            ew.Show()
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub

    Private Sub 機関紙情報ボタン_Click(sender As Object, e As RoutedEventArgs) Handles 機関紙情報ボタン.Click
        Try
            '機関紙ウィンドウの起動
            Dim ow As New OrganWindow
            ow.DBfilePath = Me.DBfilePath
            ow.Show()
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub

    Private Sub 所属情報ボタン_Click(sender As Object, e As RoutedEventArgs) Handles 所属情報ボタン.Click
        Try
            '所属ウィンドウの起動
            Dim abw As New AffiliationWindow
            abw.DBfilePath = Me.DBfilePath
            abw.Show()
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub

    Private Sub 全ての情報ボタン_Click(sender As Object, e As RoutedEventArgs) Handles 全ての情報ボタン.Click
        Try
            '全てウィンドウの起動
            Dim aw As New AllWindow
            aw.DBfilePath = Me.DBfilePath
            aw.Show()
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub

    Private Sub 筆まめボタン_Click(sender As Object, e As RoutedEventArgs) Handles 筆まめボタン.Click
        Try
            '筆まめウィンドウの起動
            Dim fw As New FudemameWindow
            fw.DBfilePath = Me.DBfilePath
            fw.Show()
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only closes this window; no path is passed on.
    ''' </summary>
    Private Sub 閉じるボタン_Click(sender As Object, e As RoutedEventArgs) Handles 閉じるボタン.Click
        Try
            'メインウィンドウを閉じる
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        End Try
    End Sub

End Class
