' Shows a post-save summary: how many files were newly added and how many were overwritten, plus a
' list of each saved file name with its status. The caller sets the count and list properties
' before the window loads, and the load handler turns them into the bound Files collection.
Imports System.Collections.ObjectModel
Imports System.Windows

Public Class PreservationWindow

    ''' <summary>
    ''' Must not exceed either list's length. For example, 3 saves with 1 overwrite shows 2 new
    ''' files.
    ''' </summary>
    Public Property 総保存回数 As Integer
    Public Property 上書き保存回数 As Integer
    Public Property 上書きファイル名 As String
    Public Property 保存ファイル名リスト As List(Of String)
    Public Property 保存状態リスト As List(Of String)

    ''' <summary>
    ''' This is replaced on load without change notification, so the DataContext is set only after
    ''' it is filled.
    ''' </summary>
    Public Property Files As ObservableCollection(Of FileInformation)

    'ロード時の処理
    Private Sub PreservationWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Errors such as a list shorter than 総保存回数 are logged and shown, not rethrown.
        Try
            '保存ファイル数の計算
            Dim 新規保存回数 = 総保存回数 - 上書き保存回数

            'テキストボックステキスト設定
            保存ファイルテキスト.Text = "新規追加のファイル ：" & 新規保存回数 & "件"
            上書きファイルテキスト.Text = "上書きされたファイル：" & 上書き保存回数 & "件"

            'リスト作成
            Files = New ObservableCollection(Of FileInformation)

            '総保存回数分
            For i = 0 To 総保存回数 - 1
                'データリソースへ保存
                Files.Add(New FileInformation() With {.Name = 保存ファイル名リスト(i), .Processing = 保存状態リスト(i)})
            Next

            'バインド
            Me.DataContext = Me

        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub


    '閉じるボタン押された時の処理
    Private Sub 閉じるボタン_Click(sender As Object, e As RoutedEventArgs) Handles 閉じるボタン.Click
        Try
            'ウィンドウ閉じる
            Me.Close()
        Catch ex As Exception
            ログ出力(ex)
            エラー表示(ex)
        End Try
    End Sub

End Class


''' <summary>
''' One row of the file list, with the file name and its processing status.
''' </summary>
Public Class FileInformation

    Public Property Name As String
    Public Property Processing As String

End Class
