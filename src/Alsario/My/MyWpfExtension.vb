' Exposes application, computer, user, log and window objects through the My namespace of a WPF
' program. The whole module is compiled only when _MyType is not "Empty". Application casts the
' running WPF application, and the other module properties hand out instances held by per-type
' providers. MyWindows keeps one field per window type. Reading a property builds that window on
' demand through Create__Instance__, and setting the property to Nothing clears the field through
' Dispose__Instance__, so the next read builds a fresh window.
Imports Alsario.NamaAlert

#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider backs one My property below; each getter returns whatever instance its
        ''' provider keeps, so all callers of that property share it.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' CType yields Nothing when no WPF application is running and throws
                ' InvalidCastException if Current is not the project's Application class.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the Application Log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns forms in project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' MyWindows pairs one public field with one property per window type, all in the same
        ''' shape; a window type added here must have a parameterless constructor and derive from
        ''' Window to satisfy Create__Instance__.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Reading this public field directly gives Nothing when no window exists yet, without
            ''' creating one as the property getter would.
            ''' </summary>
            Public m_AlertWindow As NamaAlert.AlertWindow
            Public Property AlertWindow() As NamaAlert.AlertWindow
                Get
                    ' The result is written back, so the window is built on the first read and
                    ' reused until the property is set to Nothing.
                    m_AlertWindow = Create__Instance__(m_AlertWindow)
                    Return m_AlertWindow
                End Get
                Set(ByVal value As NamaAlert.AlertWindow)
                    ' Assigning the current instance, or Nothing when none exists, does nothing;
                    ' any other window throws, so callers can only clear the slot, never swap in
                    ' their own window.
                    If value Is m_AlertWindow Then Return
                    If Not value Is Nothing Then Throw New System.ArgumentException("Property can only be set to Nothing")
                    ' Clearing only drops the reference held here; this code does not close the
                    ' window object itself.
                    Dispose__Instance__(m_AlertWindow)
                End Set
            End Property
            Public m_ImportWindow As ImportWindow
            Public Property ImportWindow() As ImportWindow
                Get
                    m_ImportWindow = Create__Instance__(m_ImportWindow)
                    Return m_ImportWindow
                End Get
                Set(ByVal value As ImportWindow)
                    If value Is m_ImportWindow Then Return
                    If Not value Is Nothing Then Throw New System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ImportWindow)
                End Set
            End Property
            Public m_MainWindow As MainWindow
            Public Property MainWindow() As MainWindow
                Get
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value Is m_MainWindow Then Return
                    If Not value Is Nothing Then Throw New System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MainWindow)
                End Set
            End Property
            Public m_OptionsWindow As OptionsWindow
            Public Property OptionsWindow() As OptionsWindow
                Get
                    m_OptionsWindow = Create__Instance__(m_OptionsWindow)
                    Return m_OptionsWindow
                End Get
                Set(ByVal value As OptionsWindow)
                    If value Is m_OptionsWindow Then Return
                    If Not value Is Nothing Then Throw New System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_OptionsWindow)
                End Set
            End Property
            ''' <summary>
            ''' Example: if MainWindow's constructor reads My.Windows.MainWindow, the field is still
            ''' Nothing and MainWindow is already in the table, so InvalidOperationException is
            ''' thrown instead of endless recursion; reading My.Windows.ImportWindow there works,
            ''' and both types stay recorded until the inner constructor ends.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException( _
                             "The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Hashtable
                    End If
                    ' The ContainsKey check above keeps this Add from meeting a duplicate key,
                    ' which Hashtable would reject with ArgumentException.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' The calling getter stores the result only after New T() returns, so the
                    ' field stays Nothing while the constructor runs. The type leaves the table
                    ' once the constructor has ended, so a window set to Nothing can be made again.
                    Try
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' ByRef makes this assignment clear the caller's backing field itself.
                instance = Nothing
            End Sub
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, starting as Nothing, so it is built on
            ''' first use; a type under construction on one thread does not block another.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Hashtable
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Equals, GetHashCode, ToString and GetType only return the Object or MyWindows
            ''' result; the attribute hides them from IntelliSense.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class

    End Module
End Namespace

#End If
