Imports System.Windows.Threading


Partial Public Class BackupMessageWindow
    ''' <summary>
    ''' Copies the resource text into 規約テキスト once the window has loaded; if that fails, the
    ''' exception is logged and shown, and the window stays open without the text.
    ''' </summary>
    Private Sub BackupMessageWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            規約テキスト.Text = My.Resources.BackupMsg
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        Finally

        End Try

    End Sub

    Private Sub 次へボタン_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles 次へボタン.Click
        Try
            ' IsChecked is a nullable Boolean, so comparing it with True treats both unchecked and
            ' Nothing as not agreed.
            If Me.同意チェックボックス.IsChecked = True Then
                Me.Hide()
                Dim LW As New LoginWindow
                ' Constructing LoginWindow runs its Initialized handler, which may ask for the
                ' database files; if the user abandons that dialog, Canceled is set and End stops
                ' the whole program at once.
                If LW.Canceled Then
                    System.Windows.MessageBox.Show("ファイルは開かれませんでした", "ファイル選択について")
                    End
                End If
                ' The login window is shown before this one closes, so an application window stays
                ' open the whole time.
                LW.Show()
                Me.Close()
                Return
            Else
                ' Declining keeps this window open so the user can tick the box and press the
                ' button again.
                System.Windows.MessageBox.Show(Me, "同意出来ない場合は当ソフトを使用することが出来ません。" & vbCrLf & "同意する場合は、「上記の文章に同意します」にチェックを入れてください。", "ご利用にあたって")

            End If
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        Finally

        End Try
    End Sub

    Private Sub キャンセルボタン_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles キャンセルボタン.Click
        Try
            Me.Close()
        Catch ex As Exception
            DRTClass.ログ出力(ex)
            DRTClass.エラー表示(ex)
        Finally

        End Try
    End Sub


End Class
