' Shows an error dialog: the contact text comes from the ErrorMsg resource and the detail text
' from ErrorMessage, which is read once in Loaded and so must be set before the window is shown.
Imports System.Windows

Public Class ErrorMessageWindow

    Public Property ErrorMessage As String

    Private Sub ErrorMessageWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            Me.エラー連絡先.Text = My.Resources.ErrorMsg
            Me.エラー詳細.Text = Me.ErrorMessage
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub

    Private Sub 閉じるボタン_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles 閉じるボタン.Click
        Try
            Me.Close()
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub
End Class
