Imports System.Xml.Linq
Imports Alsario.NamaAlert.Extension

Namespace NamaAlert.ViewModel
    ''' <summary>
    ''' Wraps a PluginWrapper for binding. Built with the parameterless constructor it has no entity
    ''' until SetEntity runs: properties then return Nothing or False and the Execute and Edit
    ''' methods return without doing anything.
    ''' </summary>
    Public Class PluginViewModel

        Inherits ViewModelBase

        ''' <summary>
        ''' Nothing until a wrapper is passed to the constructor or to SetEntity. Because the field
        ''' is WithEvents, each assignment moves the Handles binding of Plugin_RequestShowBalloonTip
        ''' to the new wrapper.
        ''' </summary>
        Private WithEvents Plugin As PluginWrapper
        ''' <summary>
        ''' Every binding property and every Execute and Edit method checks this flag first. Both
        ''' the wrapper constructor and SetEntity set it to True, and no member here sets it back to
        ''' False.
        ''' </summary>
        Private _HasEntity As Boolean
        ''' <summary>
        ''' Guid returns this value while there is no entity. As a Guid structure it starts as
        ''' Guid.Empty unless something assigns it.
        ''' </summary>
        Private _Guid As Guid

        Sub New()

        End Sub

        ''' <summary>
        ''' Assigning through the WithEvents field hooks the balloon tip forwarding as soon as the
        ''' object is built.
        ''' </summary>
        Sub New(ByVal plugin As PluginWrapper)
            Me.Plugin = plugin
            _HasEntity = True
        End Sub

        Public ReadOnly Property HasEntity As Boolean
            Get
                Return _HasEntity
            End Get
        End Property

        ''' <summary>
        ''' IsInitialized is not reset here. A wrapper swapped in after any Execute or EditOptions
        ''' call is therefore not created or initialized by this view model. No PropertyChanged is
        ''' raised, so bindings that read Name or the icons earlier keep their old values.
        ''' </summary>
        Public Sub SetEntity(ByVal plugin As PluginWrapper)
            _HasEntity = True
            ' Plugin is a WithEvents field, so this assignment also moves the
            ' RequestShowBalloonTip handler to the new wrapper.
            Me.Plugin = plugin
        End Sub

        ' --- Binding Properties ---

        Public ReadOnly Property Name As String
            Get
                ' Each delegating property follows this pattern: without an entity it returns
                ' Nothing or False, and otherwise it reads straight from the wrapper.
                If Not HasEntity Then
                    Return Nothing
                End If
                Return Me.Plugin.Name
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                If Not HasEntity Then
                    Return Nothing
                End If
                Return Me.Plugin.Description
            End Get
        End Property

        Public ReadOnly Property SmallIcon As System.Windows.Media.ImageSource
            Get
                If Not HasEntity Then
                    Return Nothing
                End If
                Return Me.Plugin.SmallIcon
            End Get
        End Property

        Public ReadOnly Property LargeIcon As System.Windows.Media.ImageSource
            Get
                If Not HasEntity Then
                    Return Nothing
                End If
                Return Me.Plugin.LargeIcon
            End Get
        End Property

        Public ReadOnly Property HasEditableOptions As Boolean
            Get
                If Not HasEntity Then
                    Return False
                End If
                Return Me.Plugin.HasEditableOptions
            End Get
        End Property

        Public ReadOnly Property HasAlertFunction As Boolean
            Get
                If Not HasEntity Then
                    Return False
                End If
                Return Me.Plugin.HasAlertFunction
            End Get
        End Property

        ''' <summary>
        ''' If LiveProgramNotify is a value type, Nothing here becomes that type's default value
        ''' rather than a null.
        ''' </summary>
        Public ReadOnly Property RequireLiveProgramNotify As LiveProgramNotify
            Get
                If Not HasEntity Then
                    Return Nothing
                End If
                Return Me.Plugin.RequireLiveProgramNotify
            End Get
        End Property

        Public ReadOnly Property HasProgramAction As Boolean
            Get
                If Not HasEntity Then
                    Return False
                End If
                Return Me.Plugin.HasProgramAction
            End Get
        End Property

        Public ReadOnly Property Guid As Guid
            Get
                If Not HasEntity Then
                    Return _Guid
                End If
                Return Me.Plugin.Guid
            End Get
        End Property

        ''' <summary>
        ''' This flag is kept in the view model, not in the wrapper, and works whether or not an
        ''' entity is set. RefreshAlertManners in StationViewModel offers only plugins where this
        ''' flag and HasAlertFunction are both True.
        ''' </summary>
        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(value As Boolean)
                _IsEnabled = value
                OnPropertyChanged("IsEnabled")
            End Set
        End Property
        Private _IsEnabled As Boolean

        Public Property Settings As PluginSettings
            Get
                Return _Settings
            End Get
            Set(value As PluginSettings)
                _Settings = value
                OnPropertyChanged("Settings")
            End Set
        End Property
        ''' <summary>
        ''' Starts as a new PluginSettings, so Initialize and Serialize get an object even when
        ''' Settings was never assigned.
        ''' </summary>
        Private _Settings As PluginSettings = New PluginSettings
        ''' <summary>
        ''' Set once by CreateInstance and never cleared, so creation and Initialize run at most
        ''' once per view model.
        ''' </summary>
        Private IsInitialized As Boolean

        ' --- Methods ---

        Private Sub CreateInstance()
            ' The plugin is created and initialized only on first use. Initialize gets the
            ' Settings object current at that moment; assigning Settings later does not call it
            ' again.
            If Not IsInitialized Then
                ' Creation comes before Initialize. If either call throws, IsInitialized stays
                ' False, and the next Execute or EditOptions call tries both again.
                Plugin.CreateInstance()
                Plugin.Initialize(Settings)
                IsInitialized = True
            End If
        End Sub

        Public Sub ExecuteAlert(ByVal program As Model.LiveProgram)
            If Not HasEntity Then
                Return
            End If

            ' The plugin is created and initialized on the first call that needs it. Later calls
            ' skip straight to the wrapper.
            CreateInstance()
            Plugin.ExecuteAlert(program)
        End Sub

        Public Sub ExecuteAction(ByVal program As Model.LiveProgram)
            If Not HasEntity Then
                Return
            End If

            CreateInstance()
            Me.Plugin.ExecuteAction(program)
        End Sub

        Public Sub ExecuteWhenLiveProgramStarted(ByVal liveProgram As Model.LiveProgram)
            If Not HasEntity Then
                Return
            End If

            CreateInstance()
            Plugin.ExecuteWhenLiveProgramStarted(liveProgram)
        End Sub

        ''' <summary>
        ''' This public overload shows the plugin's own options dialog with an owner window. The
        ''' private EditOptions(Object) only raises an event.
        ''' </summary>
        Public Sub EditOptions(ByVal dialogOwner As System.Windows.Window)
            If Not HasEntity Then
                Return
            End If

            CreateInstance()
            Plugin.EditOptions(dialogOwner)
        End Sub

        Public Event RequestEditPluginOptions As EventHandler(Of EventArgs)

        ''' <summary>
        ''' Only the command path raises this event. Whoever handles it is expected to call
        ''' EditOptions(Window) with a suitable owner.
        ''' </summary>
        Protected Overridable Sub OnEditPluginOptions(ByVal e As EventArgs)
            RaiseEvent RequestEditPluginOptions(Me, e)
        End Sub

        ' --- AlertManners SettingView ---

        Public ReadOnly Property IconAndTitle As IconAndTitleViewModel
            Get
                ' Built once from SmallIcon and Name. If it is read before SetEntity, it keeps
                ' Nothing for both.
                If _IconAndTitle Is Nothing Then
                    _IconAndTitle = New IconAndTitleViewModel(SmallIcon, Name)
                End If
                Return _IconAndTitle
            End Get
        End Property
        Private _IconAndTitle As IconAndTitleViewModel


        Public ReadOnly Property EditOptionsCommand As System.Windows.Input.ICommand
            Get
                If _EditOptionsCommand Is Nothing Then
                    ' AddressOf EditOptions binds to the EditOptions(Object) overload, because
                    ' that is the one matching the command's delegate. The command is built once
                    ' and then reused.
                    _EditOptionsCommand = New RelayCommand(AddressOf EditOptions, AddressOf CanEditOptions)
                End If
                Return _EditOptionsCommand
            End Get
        End Property
        Private _EditOptionsCommand As System.Windows.Input.ICommand


        ''' <summary>
        ''' The command only raises RequestEditPluginOptions. The dialog itself is opened by
        ''' EditOptions(Window), which needs an owner window.
        ''' </summary>
        Private Sub EditOptions(ByVal obj As Object)
            If Not HasEntity Then
                Return
            End If

            OnEditPluginOptions(New EventArgs)
        End Sub

        ''' <summary>
        ''' Without an entity HasEditableOptions is False, so the command stays disabled until
        ''' SetEntity or the wrapper constructor supplies a plugin.
        ''' </summary>
        Private Function CanEditOptions(ByVal obj As Object) As Boolean
            Return HasEditableOptions
        End Function

        ''' <summary>
        ''' Writes Guid, IsEnabled and Settings children in that order, e.g.
        ''' &lt;name&gt;&lt;Guid&gt;…&lt;/Guid&gt;&lt;IsEnabled&gt;true&lt;/IsEnabled&gt;&lt;Settings/&gt;&lt;/name&gt;.
        ''' </summary>
        Public Overrides Function Serialize(name As String) As XElement

            ' The empty namespace gives unqualified element names such as Guid and IsEnabled.
            Dim ns As XNamespace = XNamespace.Get("")

            Dim xname As XName = ns.GetName("Guid")
            Dim xname_is_enabled As XName = ns.GetName("IsEnabled")

            Dim result As XElement = New XElement(name)

            ' Guid comes from the entity when one is set, otherwise from _Guid. XElement writes a
            ' Guid in hyphenated form and a Boolean as true or false.
            result.Add(New XElement(xname, Guid))
            result.Add(New XElement(xname_is_enabled, IsEnabled))
            result.Add(Settings.Serialize("Settings"))

            Return result
        End Function

        Public Event RequestShowBalloonTip As EventHandler(Of ShowBalloonTipEventArgs)

        ''' <summary>
        ''' The sender is Me here. The forwarding handler below passes the plugin's sender instead.
        ''' </summary>
        Protected Overridable Sub OnRequestShowBalloonTip(ByVal e As ShowBalloonTipEventArgs)
            RaiseEvent RequestShowBalloonTip(Me, e)
        End Sub

        Private Sub Plugin_RequestShowBalloonTip(sender As Object, e As ShowBalloonTipEventArgs) Handles Plugin.RequestShowBalloonTip
            ' Forwards the plugin's own sender rather than Me, so handlers see the original
            ' sender.
            RaiseEvent RequestShowBalloonTip(sender, e)
        End Sub

    End Class

End Namespace
