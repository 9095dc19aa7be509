' Code-behind that lets the user pick an executable for PathTextBox through an open-file dialog.
Namespace NamaAlert
Public Class BrowserPage

    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim openFileDialog1 = New Microsoft.Win32.OpenFileDialog()
        openFileDialog1.Filter = "アプリケーション(*.exe)|*.exe"

        Try
            ' An empty or invalid path makes this fail or not exist; the empty Catch leaves the
            ' dialog at its default folder.
            Dim defaultFolder = IO.Path.GetDirectoryName(Me.PathTextBox.Text)
            If IO.Directory.Exists(defaultFolder) Then
                openFileDialog1.InitialDirectory = defaultFolder
            End If
        Catch ex As Exception
        End Try

        'OpenFileDialogを実行する。
        'ユーザーが[開く]ボタンをクリックした時は選択されたファイルを読み取る。

        If openFileDialog1.ShowDialog(ViewModelHelper.OwnerWindow) Then
            Me.PathTextBox.Text = openFileDialog1.FileName
        End If

    End Sub

End Class
End Namespace
