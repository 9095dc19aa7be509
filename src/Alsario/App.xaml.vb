' Starts the application as a single instance, loads saved user settings and window geometry
' before the main window appears, and supplies value converters used by data bindings. Main takes
' a named mutex. If another process holds it, the running instance's window is brought to the
' front and this process ends; otherwise the application runs. OnStartup then creates the window,
' applies settings through LoadSettings, starts the window's schedule and shows it unless tray
' mode is on. The shared window field is also used by the unhandled-exception handler to report
' errors in the status bar, and the mutex is released when the application exits.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Threading.Thread
Imports System.Windows.Data
Imports System.Xml.Linq

''' <summary>
''' App 
''' </summary>
Friend Class Application
    Inherits System.Windows.Application

#Region "  アプリケーションの開始/終了  "
    ' Application 2重起動禁止用の Mutex 
    Private Shared MyMutex As Mutex
    ''' <summary>
    ''' Shared so the exception handler can reach the window; it is assigned in OnStartup before
    ''' LoadSettings writes its size, position and visibility.
    ''' </summary>
    Private Shared Window As MainWindow

    ' ハンドルされない例外が発生した時に発生するイベントのデリゲート
    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' The message is prefixed with the local time, giving text such as "14:05 内部エラー: ...".
        Dim DateString As String = Now.ToString("HH:mm")
        Window.AddStatusBarText(DateString + " 内部エラー: " & e.Exception.Message)
        ' Shown in the status bar, the error ends no more than the action that raised it.
        e.Handled = True
    End Sub

    ' アプリケーション終了時にミューテックスを解放する
    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        ' A second instance clears this field and returns before it ever runs, so only the process
        ' that owns the mutex releases it here.
        If MyMutex IsNot Nothing Then
            MyMutex.ReleaseMutex()
            MyMutex.Close()
        End If
    End Sub

    ''' <summary>
    ''' アプリケーションを開始する
    ''' </summary>
    <DebuggerNonUserCode()>
    <STAThread()>
    Public Shared Sub Main()
        ' [Application.2重起動禁止] ミューテックスの作成.
        MyMutex = New Mutex(False, My.Resources.ApplicationName)

        ' [Application.2重起動禁止] ミューテックスの所有権を要求する
        If Not MyMutex.WaitOne(0, False) Then
            ' [Application.2重起動禁止] アプリケーションが既に起動している場合

            ' ミューテックスの破棄
            MyMutex.Close()
            ' Cleared after closing so the Nothing check on exit does not treat the closed handle
            ' as held.
            MyMutex = Nothing

            ' アプリケーションの情報
            Dim MyProcess As Process = Process.GetCurrentProcess
            ' The mutex only shows that another instance exists; the process name is what locates
            ' that instance.
            Dim MyName As String = MyProcess.ProcessName
            Dim MyId As Integer = MyProcess.Id

            ' 同じ名前のプロセス
            Dim MyProcesses() As Process = Process.GetProcessesByName(MyName)

            ' 同じ名前のプロセスが現在のプロセスかどうかテストする
            For Each TargetProcess As Process In MyProcesses
                ' The list from GetProcessesByName includes this process too, so its own Id is
                ' skipped.
                If MyId <> TargetProcess.Id Then
                    ' 現在のプロセスでない場合 
                    ' 2重起動を禁止するアプリケーションウィンドウをアクティベートする
                    NativeMethods.ShowWindow(TargetProcess.MainWindowHandle, SHOW_WINDOW.SW_SHOWNORMAL)
                    ' 2重起動を禁止するアプリケーションのウィンドウを最前面にする
                    NativeMethods.SetForegroundWindow(TargetProcess.MainWindowHandle)
                    ' Only the first other process found is activated.
                    Exit For
                End If
            Next

            ' Returning from Main without running the Application ends this second process.
            Exit Sub
        Else
            ' アプリケーションを実行する.
            Dim Application As New Global.Alsario.Application
            ' Run raises startup, which calls OnStartup, and blocks until the application shuts
            ' down.
            Application.Run()
        End If

    End Sub

    ''' <summary>
    ''' アプリケーション開始時に発生するイベントをハンドルする
    ''' </summary>
    Protected Overrides Sub OnStartup(ByVal e As System.Windows.StartupEventArgs)
        ' The order matters. The window must exist before LoadSettings writes its geometry and
        ' visibility, Start runs after settings are applied, and Show is skipped in tray mode so
        ' the window stays hidden.
        MyBase.OnStartup(e)

        ' メインウィンドウインスタンスを生成する
        Window = New MainWindow

        ' 設定を反映する
        Dim Settings As UserSettings = Me.LoadSettings()

        ' スケジュールを開始する
        Window.Start()

        ' 常駐する
        If Settings IsNot Nothing AndAlso Not Settings.General.IsInTray Then
            ' 常駐に設定されていない場合
            window.Show()
        End If

    End Sub

    ''' <summary>
    ''' 内部プロパティをロードする
    ''' </summary>
    Private Function LoadSettings() As Global.Alsario.UserSettings
        Dim Settings As UserSettings = Nothing
        Dim Doc As XDocument
        Dim FileName As String
        Dim Folder As String
        Dim File As String
        Dim MainWindowElement As XElement
        ' An empty namespace means every tag below matches only unqualified element names.
        Dim XmlNamespace As XNamespace = XNamespace.Get("")

        Dim TagSettings As XName = XmlNamespace.GetName("settings")
        Dim TagUI As XName = XmlNamespace.GetName("UI")
        Dim TagMainWindow As XName = XmlNamespace.GetName("MainWindow")
        Dim TagWidth As XName = XmlNamespace.GetName("Width")
        Dim TagHeight As XName = XmlNamespace.GetName("Height")
        Dim TagLeft As XName = XmlNamespace.GetName("Left")
        Dim TagTop As XName = XmlNamespace.GetName("Top")

        ' Created before the Try so a usable object is returned when the file is missing or
        ' reading fails partway; fields read before a failure keep their loaded values.
        Settings = New UserSettings

        Try
            ' フォルダ.
            Folder = IO.Path.Combine(Environment.GetFolderPath( _
                                          Environment.SpecialFolder.ApplicationData), _
                                          "Alsario\NamaAlert\1.0.0.0")
            ' 設定ファイル名.
            FileName = My.Resources.UserSettingsFile
            ' 設定ファイルのフルパス
            File = IO.Path.Combine(Folder, FileName)
            If Not IO.File.Exists(File) Then
                ' With no settings file this returns the defaults, which keep the window out of
                ' the tray.
                Return Settings
            End If

            ' Any load, parse or conversion failure from here on is caught and logged, and the
            ' settings as read so far are returned.
            Doc = XDocument.Load(File)

            ' The root must be a settings element. Its first child element, whatever its name,
            ' goes to Deserialize, and a root with no children makes First throw into the Catch.
            If Doc.Elements(TagSettings).Count > 0 Then
                ' 最上位要素から読み込む
                Settings.Deserialize(Doc.Elements(TagSettings).Elements.First)

                ' UI 要素を取得する
                If Doc.Elements(TagSettings).Elements(TagUI).Elements(TagMainWindow).Count > 0 Then
                    ' The UI/MainWindow path is read directly from the file here, separately from
                    ' Deserialize.
                    MainWindowElement = Doc.Elements(TagSettings).Elements(TagUI).Elements(TagMainWindow).First
                    ' The Visual Basic Value axis property gives Nothing when the element is
                    ' absent, so a missing value leaves the window's own setting. CInt rounds text
                    ' such as "800.5" to 800 and throws on non-numeric text.
                    If MainWindowElement.Elements(TagWidth).Value IsNot Nothing Then
                        Window.Width = CInt(MainWindowElement.Elements(TagWidth).Value)
                    End If
                    If MainWindowElement.Elements(TagHeight).Value IsNot Nothing Then
                        Window.Height = CInt(MainWindowElement.Elements(TagHeight).Value)
                    End If
                    If MainWindowElement.Elements(TagLeft).Value IsNot Nothing Then
                        Window.Left = CInt(MainWindowElement.Elements(TagLeft).Value)
                    End If
                    If MainWindowElement.Elements(TagTop).Value IsNot Nothing Then
                        Window.Top = CInt(MainWindowElement.Elements(TagTop).Value)
                    End If
                End If

            End If

            ' 常駐が有効な場合は非表示にする
            If Settings.General.IsInTray Then
                ' Collapsed keeps the window hidden; OnStartup also skips Show for the same
                ' setting.
                Window.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            ' Errors are logged rather than raised, so startup continues with whatever settings
            ' were loaded.
            ErrorLog.Write(ex)
        End Try

        Return Settings

    End Function


    ''' <summary>
    ''' バージョン情報.
    ''' </summary>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' A new AssemblyInfo is built on each read, describing the assembly that contains this
            ' code.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

#End Region

End Class

''' <summary>
''' コンバータ.
''' </summary>
Public Class IntegerToStringConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo _
                            ) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' CInt accepts numbers and numeric text; Nothing becomes 0 and so gives "0".
        Return CInt(value).ToString

    End Function

    Public Function ConvertBack(ByVal value As Object, _
                                ByVal targetType As System.Type, _
                                ByVal parameter As Object, _
                                ByVal culture As System.Globalization.CultureInfo _
                                ) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        ' Returning UnsetValue tells WPF binding that no value was produced, so the source
        ' property is not updated.
        If value Is Nothing Then Return DependencyProperty.UnsetValue

        Try
            ' Numeric text such as "42" becomes 42. Text such as "abc" throws and falls through to
            ' UnsetValue, leaving the source as it was.
            Return CInt(value)
        Catch ex As Exception
            Return DependencyProperty.UnsetValue
        End Try

    End Function

End Class

''' <summary>
''' 番組一覧表の詳細行の DescriptionText の幅コンバータ.
''' </summary>
Public Class ProgramDataGridRowDetailsWidthConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Subtracts 60 from the bound width and never returns less than 1: a width of 500 gives
        ' 440, and a width of 40 gives 1.
        Dim Width As Double = CDbl(value)
        If Width - 60 > 0 Then
            Return Width - 60
        Else
            Return 1
        End If
    End Function
    Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' One-way only; this converter never writes back to the source.
        Throw New NotSupportedException()
    End Function

End Class

''' <summary>
''' 番組一覧表の初回放送日の値コンバータ.
''' </summary>
Public Class RecentAirdateConverter
    Implements IValueConverter

    Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim AirDate As DateTime = CDate(value)
        ' Dates before this cutoff are shown as an empty string.
        If AirDate < New DateTime(2008, 12, 12) Then Return ""

        Dim RecentStr As String = ""
        ' Each span is the full elapsed time in its own unit. The largest unit that reaches 1 is
        ' chosen, and anything over 31 days collapses to a single label.
        Dim SpanDay As Double = Now.Subtract(AirDate).TotalDays
        Dim SpanHour As Double = Now.Subtract(AirDate).TotalHours
        Dim SpanMinutes As Double = Now.Subtract(AirDate).TotalMinutes

        If SpanDay > 31 Then
            RecentStr = "1ヶ月以上前"
        ElseIf SpanDay >= 1 Then
            ' CInt rounds halves to even: 1.6 days shows "2日前", 26 hours (1.08 days) shows "1日前",
            ' and 90 minutes (1.5 hours) shows "2時間前".
            RecentStr = CInt(SpanDay).ToString + "日前"
        ElseIf SpanHour >= 1 Then
            RecentStr = CInt(SpanHour).ToString + "時間前"
        Else
            RecentStr = CInt(SpanMinutes).ToString + "分前"
        End If

        If RecentStr <> "" Then RecentStr = " (" + RecentStr + ")"
        ' The result looks like "03月05日 21:30 (2時間前)".
        Return AirDate.ToString("MM月dd日 HH:mm") + RecentStr
    End Function

    Function ConvertBack(ByVal value As Object, _
                         ByVal targetType As Type, _
                         ByVal parameter As Object, _
                         ByVal culture As CultureInfo _
                         ) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Display only; converting back is not supported.
        Throw New NotSupportedException()
    End Function

End Class
