''' <summary>
''' Plays an alert sound file by sending MCI command strings through NativeMethods.mciSendString,
''' always under one fixed alias, so only one sound is open at a time. The shared IsOpened flag
''' tells PlaySound to stop and close the previous sound first. The parameterless PlaySound uses the
''' path stored by SetSettings.
''' </summary>
Public Class SoundManager
    Implements IDisposable

#Region "定数"

    Private Const SoundAliasName As String = "NamaAlertSound"

#End Region

#Region "メンバ変数"

    Private Shared IsOpened As Boolean
    Private Shared _settings As SoundSettings

#End Region

#Region "プライベートメソッド"

    Private Sub New()
    End Sub

    Private Shared Sub StopSound()
        Dim cmd As String
        cmd = "stop " + SoundAliasName
        NativeMethods.mciSendString(cmd, Nothing, IntPtr.Zero, IntPtr.Zero)

        cmd = "close " + SoundAliasName
        NativeMethods.mciSendString(cmd, Nothing, IntPtr.Zero, IntPtr.Zero)

        IsOpened = False
    End Sub

#End Region

#Region "パブリックメソッド"

    ''' <summary>
    ''' 音声設定を行います。
    ''' </summary>
    ''' <param name="settings">SoundSettingsインスタンス</param>
    Public Shared Sub SetSettings(settings As SoundSettings)
        _settings = settings
    End Sub

    ''' <summary>
    ''' Only values from 0 to 10000 are sent; for example, 5000 becomes "setaudio NamaAlertSound
    ''' volume to 5000". Other values are ignored. The command addresses the alias that PlaySound
    ''' opens.
    ''' </summary>
    Public Shared Sub SetVolume(ByVal value As Integer)
        If 0 <= value AndAlso value <= 10000 Then
            Dim cmd As String

            cmd = "setaudio " & SoundAliasName & " volume to " & value.ToString()

            NativeMethods.mciSendString(cmd, Nothing, IntPtr.Zero, IntPtr.Zero)

        End If
    End Sub

    Public Shared Sub PlaySound(ByVal file As String)

        Try
            ' A missing file makes the method return without action. The trimmed path is used both
            ' for this check and for the open command.
            If Not System.IO.File.Exists(file.Trim) Then
                Return
            End If

            file = file.Trim

            If IsOpened Then
                StopSound()
            End If

            Dim cmd As String
            Dim extension As String = System.IO.Path.GetExtension(file).ToLower

            ' The mpegvideo type is named explicitly for .mp3, while other extensions leave device
            ' selection to MCI. The quotes around the path keep spaces intact.
            If extension = ".mp3" Then
                cmd = "open """ + file + """ type mpegvideo alias " & SoundAliasName

            Else
                cmd = "open """ + file + """ alias " & SoundAliasName

            End If

            ' A nonzero result means the open failed, so IsOpened stays False and nothing is
            ' played.
            If NativeMethods.mciSendString(cmd, Nothing, IntPtr.Zero, IntPtr.Zero) <> 0 Then
                Return
            End If

            cmd = "play " & SoundAliasName

            ' The flag is set before play so that the next PlaySound closes the alias even if play
            ' fails.
            IsOpened = True

            NativeMethods.mciSendString(cmd, Nothing, IntPtr.Zero, IntPtr.Zero)

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub PlaySound()
        If _settings IsNot Nothing Then
            PlaySound(_settings.Path)
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose() に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
