' Dialog that edits alert settings, either the defaults in UserSettings or the alert channels of a
' list of AlertTarget objects. The constructor makes the passed UserSettings the DataContext and
' opens an edit on the window's BindingGroup. OkButton_Click commits that edit and
' CancelButton_Click cancels it, and both then close the window. With no targets, DefaultAlertGrid
' binds straight to DefaultAlert. With targets, it binds to a SelectAlertDataContext whose five
' flags are merged from the targets and written back only on OK, while the test mail and sound
' commands use the values currently typed in, before any commit.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Collections.Generic
Public Class AlertSettingsWindow

    Public Shared ReadOnly SendMailCommand As New RoutedCommand("SendMail", GetType(GeneralSettingsWindow))
    Public Shared ReadOnly PlaySoundCommand As New RoutedCommand("PlaySound", GetType(GeneralSettingsWindow))
    Public Shared ReadOnly SetDefaultCommand As New RoutedCommand("SetDefault", GetType(GeneralSettingsWindow))

    ''' <summary>
    ''' Casts DataContext, which the constructor sets to the UserSettings passed in, so the handlers
    ''' can reach its Mail, Browser and Sound sections.
    ''' </summary>
    Private ReadOnly Property Context() As UserSettings
        Get
            Return CType(DataContext, UserSettings)
        End Get
    End Property
    ''' <summary>
    ''' Targets whose flags OK overwrites; Nothing or an empty list means the dialog edits
    ''' DefaultAlert instead.
    ''' </summary>
    Private _targets As IList(Of AlertTarget)

    Public Sub New(ByVal targets As IList(Of AlertTarget), ByVal setting As UserSettings)

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        DataContext = setting
        ' Must follow the DataContext assignment; OkButton_Click commits and CancelButton_Click
        ' cancels this edit.
        BindingGroup.BeginEdit()

        ' The password box is filled by hand from the stored value through Decrypt, and
        ' OkButton_Click writes it back through Encrypt, since PasswordBox.Password is not a
        ' bindable property.
        MailPasswordTextBox.Password = Context.Mail.Password.Decrypt()

        _targets = targets

        If _targets Is Nothing OrElse _targets.Count = 0 Then
            DescriptionTextBox.Text = "既定の通知設定をします。"
            DefaultAlertGrid.DataContext = setting.DefaultAlert
        Else
            DescriptionTextBox.Text = targets.Count.ToString & "個の放送局の通知設定をします。"
            ' _selectAlertDataContext already exists here because field initializers run before
            ' the constructor body.
            DefaultAlertGrid.DataContext = _selectAlertDataContext
            Dim base As AlertTarget = targets.First

            With _selectAlertDataContext
                ' Each flag is shown only when every target agrees with the first one; otherwise
                ' it is set to Nothing. Example: AlertByMail values True, True, False give
                ' Nothing, while AlertByWindow values True, True, True give True.
                If targets.All(Function(t) t.AlertByWindow = base.AlertByWindow) Then
                    .AlertByWindow = base.AlertByWindow
                Else
                    .AlertByWindow = Nothing
                End If
                If targets.All(Function(t) t.AlertByBalloon = base.AlertByBalloon) Then
                    .AlertByBalloon = base.AlertByBalloon
                Else
                    .AlertByBalloon = Nothing
                End If

                If targets.All(Function(t) t.AlertByBrowser = base.AlertByBrowser) Then
                    .AlertByBrowser = base.AlertByBrowser
                Else
                    .AlertByBrowser = Nothing
                End If
                If targets.All(Function(t) t.AlertByMail = base.AlertByMail) Then
                    .AlertByMail = base.AlertByMail
                Else
                    .AlertByMail = Nothing
                End If
                If targets.All(Function(t) t.AlertBySound = base.AlertBySound) Then
                    .AlertBySound = base.AlertBySound
                Else
                    .AlertBySound = Nothing
                End If
            End With
        End If

    End Sub

    Private Sub BrowserPathClearButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        BrowserPathTextBox.Clear()
    End Sub
    Private Sub BrowserPathButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A chosen file is written directly to Context.Browser.Path rather than to the text box;
        ' if the dialog is cancelled, the path is left unchanged.
        Dim f = New OpenFileDialog
        f.Filter = "アプリケーション ファイル(*.exe)|*.exe"
        With f
            If .ShowDialog() Then
                Context.Browser.Path = .FileName
            End If
        End With
    End Sub
    ''' <summary>
    ''' Sends a test mail built from the values currently in the form, read as proposed values from
    ''' the binding group, so nothing has to be committed first. The first MailSettings among the
    ''' group's items is used, and if none is found or any value cannot be read, the method returns
    ''' without sending.
    ''' </summary>
    Private Sub SendMailCommandBinding_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim mail As MailSettings = Nothing
        For Each item In BindingGroup.Items
            If TypeOf item Is MailSettings Then
                mail = CType(item, MailSettings)
                Exit For
            End If
        Next
        If mail Is Nothing Then
            Return
        End If

        Dim toObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "ToAddress", toObj) Then
            Return
        End If

        Dim fromObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "FromAddress", fromObj) Then
            Return
        End If

        Dim smtpObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "SmtpServer", smtpObj) Then
            Return
        End If

        Dim portObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "Port", portObj) Then
            Return
        End If

        Dim encodingObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "Encoding", encodingObj) Then
            Return
        End If

        Dim userObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "UserName", userObj) Then
            Return
        End If

        Dim sslObj As Object = Nothing
        If Not BindingGroup.TryGetValue(mail, "EnableSsl", sslObj) Then
            Return
        End If

        ' The password comes from the box rather than Context.Mail, passed through Encrypt just as
        ' OkButton_Click stores it.
        MailManager.Send("テスト送信", My.Resources.ApplicationName, CStr(toObj), CStr(fromObj), CStr(smtpObj), CInt(portObj), CStr(encodingObj), CBool(sslObj), CStr(userObj), MailPasswordTextBox.Password.Encrypt())

    End Sub


    ''' <summary>
    ''' Enables the test mail only when To, From, SMTP server, port and encoding are all non-empty;
    ''' user name and SSL are not checked. In VB a Nothing string equals "", so missing values also
    ''' disable it, and the port goes through CStr and Trim, so a port of "  " disables the command
    ''' while 25 passes.
    ''' </summary>
    Private Sub SendMailCommandBinding_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim mail As MailSettings = Nothing
        For Each item In BindingGroup.Items
            If TypeOf item Is MailSettings Then
                mail = CType(item, MailSettings)
                Exit For
            End If
        Next
        If mail Is Nothing Then
            Return
        End If

        Dim toObj As Object = Nothing
        If BindingGroup.TryGetValue(mail, "ToAddress", toObj) Then
            If DirectCast(toObj, String) = "" Then Return
            Dim fromObj As Object = Nothing
            If BindingGroup.TryGetValue(mail, "FromAddress", fromObj) Then
                If DirectCast(fromObj, String) = "" Then Return
                Dim smtpObj As Object = Nothing
                If BindingGroup.TryGetValue(mail, "SmtpServer", smtpObj) Then
                    If DirectCast(smtpObj, String) = "" Then Return
                    Dim portObj As Object = Nothing
                    If BindingGroup.TryGetValue(mail, "Port", portObj) Then
                        If CStr(portObj).Trim = "" Then Return
                        Dim encodingObj As Object = Nothing
                        If BindingGroup.TryGetValue(mail, "Encoding", encodingObj) Then
                            If DirectCast(encodingObj, String) = "" Then Return
                            e.CanExecute = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub PlaySoundCommandBinding_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Plays whatever path is in the text box, which may not yet be committed to Context.Sound.
        SoundManager.PlaySound(SoundPathTextBox.Text)
    End Sub

    Private Sub PlaySoundCommandBinding_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If SoundPathTextBox.Text.Trim <> "" Then
            e.CanExecute = True
        End If
    End Sub

    Private Sub SoundPathButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim f = New OpenFileDialog
        f.Filter = "サウンド ファイル(*.wav, *.mid, *.mp3, *.wma)|*.wav;*.mid;*.midi;*.mp3;*.wma"
        With f
            If .ShowDialog() Then
                ' As with the browser path, the chosen file goes straight to Context.Sound.Path,
                ' and a cancelled dialog changes nothing.
                Context.Sound.Path = .FileName
            End If
        End With
    End Sub
    Private Sub SoundPathClearButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SoundPathTextBox.Clear()
    End Sub

    ''' <summary>
    ''' The password box is not part of the binding group, so its value is copied into Context.Mail
    ''' by hand before the group is committed.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Context.Mail.Password = MailPasswordTextBox.Password.Encrypt()
        BindingGroup.CommitEdit()

        ' In default mode the grid's own binding group is committed into DefaultAlert; in target
        ' mode its proposed values are read and copied onto each target.
        If _targets Is Nothing OrElse _targets.Count = 0 Then
            DefaultAlertGrid.BindingGroup.CommitEdit()
        Else
            With DefaultAlertGrid.BindingGroup
                ' Item 0 is the SelectAlertDataContext that the constructor assigned as the grid's
                ' DataContext.
                Dim alertContext = CType(.Items(0), SelectAlertDataContext)
                Dim windowObj As Object = Nothing
                If .TryGetValue(alertContext, "AlertByWindow", windowObj) Then
                    ' A flag still at Nothing means the user left a mixed value untouched, so each
                    ' target keeps its own value, while True or False overwrites every target.
                    ' Example: three targets with AlertByWindow True, False, True and the box left
                    ' indeterminate stay True, False, True.
                    If CType(windowObj, Boolean?).HasValue Then
                        For Each t In _targets
                            t.AlertByWindow = CBool(windowObj)
                        Next
                    End If
                End If
                Dim balloonObj As Object = Nothing
                If .TryGetValue(alertContext, "AlertByBalloon", balloonObj) Then
                    If CType(balloonObj, Boolean?).HasValue Then
                        For Each t In _targets
                            t.AlertByBalloon = CBool(balloonObj)
                        Next
                    End If
                End If
                Dim browserObj As Object = Nothing
                If .TryGetValue(alertContext, "AlertByBrowser", browserObj) Then
                    If CType(browserObj, Boolean?).HasValue Then
                        For Each t In _targets
                            t.AlertByBrowser = CBool(browserObj)
                        Next
                    End If
                End If
                Dim mailObj As Object = Nothing
                If .TryGetValue(alertContext, "AlertByMail", mailObj) Then
                    If CType(mailObj, Boolean?).HasValue Then
                        For Each t In _targets
                            t.AlertByMail = CBool(mailObj)
                        Next
                    End If
                End If
                Dim soundObj As Object = Nothing
                If .TryGetValue(alertContext, "AlertBySound", soundObj) Then
                    If CType(soundObj, Boolean?).HasValue Then
                        For Each t In _targets
                            t.AlertBySound = CBool(soundObj)
                        Next
                    End If
                End If
            End With
        End If

        Me.Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Nothing is written to the targets or to Mail.Password here, since those are only copied
        ' in OkButton_Click.
        BindingGroup.CancelEdit()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Holds the merged flags, each possibly Nothing, for target mode; with no targets, the grid
    ''' binds to DefaultAlert instead.
    ''' </summary>
    Private _selectAlertDataContext As New SelectAlertDataContext

    Private Sub SetDefaultCommandBinding_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Commits only the alert grid's binding group, not the window's.
        DefaultAlertGrid.BindingGroup.CommitEdit()
    End Sub
    Private Sub SetDefaultCommandBinding_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    End Sub

End Class
