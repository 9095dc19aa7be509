' Client proxy for a SOAP configuration service with one operation, GetSettings, which sends a
' version string and returns an array of Key/Value string pairs. ConfigSoapClient offers three
' ways to call it: GetSettings blocks, BeginGetSettings with EndGetSettings follows the
' IAsyncResult pattern, and GetSettingsAsync reports through the GetSettingsCompleted event. Each
' way wraps the version in a GetSettingsRequest, sends it through the ConfigSoap channel that
' ClientBase provides, and unwraps GetSettingsResponse.Body.GetSettingsResult. Option Strict makes
' every narrowing conversion here an explicit CType.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace ServiceReference
    
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="KeyValuePair", [Namespace]:="http://namaalert.example/")>  _
    Partial Public Class KeyValuePair
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Keeps XML members that the data contract serializer reads but cannot map to Key or
        ''' Value, so they survive a round trip. NonSerialized keeps it out of the binary
        ''' serialization that SerializableAttribute enables.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream that lacks this field, leaving
        ''' it Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private KeyField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValueField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With EmitDefaultValue False, a Nothing key is left out of the XML instead of being
        ''' written as a nil element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property Key() As String
            Get
                Return Me.KeyField
            End Get
            Set
                ' References are compared, not text. Assigning the same string instance raises
                ' nothing, while an equal but distinct string still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.KeyField, value) <> true) Then
                    Me.KeyField = value
                    Me.RaisePropertyChanged("Key")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property Value() As String
            Get
                Return Me.ValueField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ValueField, value) <> true) Then
                    Me.ValueField = value
                    Me.RaisePropertyChanged("Value")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Lets bound views see Key and Value changes.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' When no handlers are attached, RaiseEvent does nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Partial Public Class GetSettingsRequest
        
        ''' <summary>
        ''' Because IsWrapped is False, this body element, named GetSettings, sits directly in the
        ''' SOAP body instead of inside a wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetSettings", [Namespace]:="http://namaalert.example/", Order:=0)>  _
        Public Body As GetSettingsRequestBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Builds the request in one step, whereas GetSettings fills Body field by field.
        ''' </summary>
        Public Sub New(ByVal Body As GetSettingsRequestBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://namaalert.example/")>  _
    Partial Public Class GetSettingsRequestBody
        
        ''' <summary>
        ''' This is the request's only parameter. Because EmitDefaultValue is False, a Nothing
        ''' version is omitted from the XML.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public version As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal version As String)
            MyBase.New
            Me.version = version
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class GetSettingsResponse
        
        ''' <summary>
        ''' Body is read from the reply's element named GetSettingsResponse in the service
        ''' namespace.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetSettingsResponse", [Namespace]:="http://namaalert.example/", Order:=0)>  _
        Public Body As GetSettingsResponseBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As GetSettingsResponseBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://namaalert.example/")>  _
    Partial Public Class GetSettingsResponseBody
        
        ''' <summary>
        ''' This stays Nothing when the reply carries no result element, so callers of GetSettings
        ''' and EndGetSettings can receive Nothing rather than an empty array.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public GetSettingsResult() As KeyValuePair
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal GetSettingsResult() As KeyValuePair)
            MyBase.New
            Me.GetSettingsResult = GetSettingsResult
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class GetSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Filled from the Object array that OnEndGetSettings builds; slot 0 holds the KeyValuePair
        ''' array.
        ''' </summary>
        Private results() As Object
        
        Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<summary>Gets the result values of the Web service method invocation.</summary>
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                ' This throws first if the call failed or was cancelled, so a GetSettingsCompleted
                ' handler should read Error and Cancelled before Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The config service's contract. Its endpoint, named ConfigSoap, is in app.config; the program
    ''' gives the address from My.Settings.ConfigSoapUri.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://namaalert.example/", ConfigurationName:="ServiceReference.ConfigSoap")>  _
    Public Interface ConfigSoap
        
        ''' <summary>
        ''' ReplyAction "*" accepts a reply carrying any action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://namaalert.example/GetSettings", ReplyAction:="*")>  _
        Function GetSettings(ByVal request As GetSettingsRequest) As GetSettingsResponse
        
        ''' <summary>
        ''' AsyncPattern True pairs this with EndGetSettings. Since it shares the sync operation's
        ''' Action, it is the same GetSettings call on the wire, split into a start and a finish.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://namaalert.example/GetSettings", ReplyAction:="*")>  _
        Function BeginGetSettings(ByVal request As GetSettingsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        
        Function EndGetSettings(ByVal result As System.IAsyncResult) As GetSettingsResponse
    End Interface
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class ConfigSoapClient
        Inherits System.ServiceModel.ClientBase(Of ConfigSoap)
        Implements ConfigSoap
        
        ''' <summary>
        ''' These delegates are created on the first GetSettingsAsync call and reused afterwards.
        ''' </summary>
        Private onBeginGetSettingsDelegate As BeginOperationDelegate
        
        Private onEndGetSettingsDelegate As EndOperationDelegate
        
        Private onGetSettingsCompletedDelegate As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Takes the endpoint settings for this contract from the application configuration.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The given address replaces the one in the named endpoint configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entry, because the binding and address are supplied directly.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Raised from OnGetSettingsCompleted when a GetSettingsAsync call ends, whether or not it
        ''' failed.
        ''' </summary>
        Public Event GetSettingsCompleted As System.EventHandler(Of GetSettingsCompletedEventArgs)
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ServiceReference_ConfigSoap_GetSettings(ByVal request As GetSettingsRequest) As GetSettingsResponse Implements ConfigSoap.GetSettings
            ' Sends the request over the channel that ClientBase opens for ConfigSoap;
            ' communication and fault exceptions reach the caller.
            Return MyBase.Channel.GetSettings(request)
        End Function
        
        ''' <summary>
        ''' Blocking form: it builds the request around version and calls through the ConfigSoap
        ''' interface, so ServiceReference_ConfigSoap_GetSettings runs. Only the result array is
        ''' returned.
        ''' </summary>
        Public Function GetSettings(ByVal version As String) As KeyValuePair()
            Dim inValue As GetSettingsRequest = New GetSettingsRequest()
            inValue.Body = New GetSettingsRequestBody()
            inValue.Body.version = version
            Dim retVal As GetSettingsResponse = CType(Me,ConfigSoap).GetSettings(inValue)
            Return retVal.Body.GetSettingsResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ServiceReference_ConfigSoap_BeginGetSettings(ByVal request As GetSettingsRequest, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult Implements ConfigSoap.BeginGetSettings
            ' Forwards straight to the channel's asynchronous begin call without any wrapping.
            Return MyBase.Channel.BeginGetSettings(request, callback, asyncState)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function BeginGetSettings(ByVal version As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim inValue As GetSettingsRequest = New GetSettingsRequest()
            inValue.Body = New GetSettingsRequestBody()
            inValue.Body.version = version
            Return CType(Me,ConfigSoap).BeginGetSettings(inValue, callback, asyncState)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function ServiceReference_ConfigSoap_EndGetSettings(ByVal result As System.IAsyncResult) As GetSettingsResponse Implements ConfigSoap.EndGetSettings
            Return MyBase.Channel.EndGetSettings(result)
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function EndGetSettings(ByVal result As System.IAsyncResult) As KeyValuePair()
            Dim retVal As GetSettingsResponse = CType(Me,ConfigSoap).EndGetSettings(result)
            Return retVal.Body.GetSettingsResult
        End Function
        
        ''' <summary>
        ''' ClientBase.InvokeAsync calls this with the one-element array that GetSettingsAsync
        ''' packs, so slot 0 is the version.
        ''' </summary>
        Private Function OnBeginGetSettings(ByVal inValues() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Dim version As String = CType(inValues(0),String)
            Return Me.BeginGetSettings(version, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Puts the array in the single slot of the results array, which
        ''' GetSettingsCompletedEventArgs.Result reads back.
        ''' </summary>
        Private Function OnEndGetSettings(ByVal result As System.IAsyncResult) As Object()
            Dim retVal() As KeyValuePair = Me.EndGetSettings(result)
            Return New Object() {retVal}
        End Function
        
        Private Sub OnGetSettingsCompleted(ByVal state As Object)
            ' Event args are built only when a handler is attached. state is the
            ' InvokeAsyncCompletedEventArgs that ClientBase passes to the completion callback.
            If (Not (Me.GetSettingsCompletedEvent) Is Nothing) Then
                Dim e As System.ServiceModel.ClientBase(Of ConfigSoap).InvokeAsyncCompletedEventArgs = CType(state,System.ServiceModel.ClientBase(Of ConfigSoap).InvokeAsyncCompletedEventArgs)
                RaiseEvent GetSettingsCompleted(Me, New GetSettingsCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same as the two-argument overload with userState Nothing.
        ''' </summary>
        Public Sub GetSettingsAsync(ByVal version As String)
            Me.GetSettingsAsync(version, Nothing)
        End Sub
        
        Public Sub GetSettingsAsync(ByVal version As String, ByVal userState As Object)
            If (Me.onBeginGetSettingsDelegate Is Nothing) Then
                Me.onBeginGetSettingsDelegate = AddressOf Me.OnBeginGetSettings
            End If
            If (Me.onEndGetSettingsDelegate Is Nothing) Then
                Me.onEndGetSettingsDelegate = AddressOf Me.OnEndGetSettings
            End If
            If (Me.onGetSettingsCompletedDelegate Is Nothing) Then
                Me.onGetSettingsCompletedDelegate = AddressOf Me.OnGetSettingsCompleted
            End If
            ' InvokeAsync runs the begin delegate and calls the end delegate when the reply
            ' arrives. It then posts the completion delegate through the synchronization context
            ' that was current at this call, so when started on a UI thread the event fires on
            ' that thread.
            MyBase.InvokeAsync(Me.onBeginGetSettingsDelegate, New Object() {version}, Me.onEndGetSettingsDelegate, Me.onGetSettingsCompletedDelegate, userState)
        End Sub
    End Class
End Namespace
