' Maps a database named namaalert onto LINQ to SQL entity classes and gives one typed table per
' entity through a DataContext subclass. Each entity keeps its column values in private fields and
' sends every write through a setter. That setter skips equal values, raises PropertyChanging
' before the write and PropertyChanged after it, so the context's change tracker can record
' original values before SubmitChanges. A Bind row links a LiveInfo row to a Tags row by foreign
' key. The association setters on Bind and the attach and detach callbacks on LiveInfo's Bind set
' keep both ends and the key fields in step.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping


<Database(Name:="namaalert")> _
Partial Public Class DatabaseContext

    Inherits System.Data.Linq.DataContext

    ''' <summary>
    ''' Built once in the shared constructor and passed to the base DataContext by the two
    ''' constructors that take no mapping source, so all those contexts read their mapping from one
    ''' shared instance.
    ''' </summary>
    Private Shared mappingSource As System.Data.Linq.Mapping.MappingSource

    ''' <summary>
    ''' Runs before any constructor or shared member is used, so the field is already set when the
    ''' first constructor hands it to MyBase.New.
    ''' </summary>
    Shared Sub New()
        ' AttributeMappingSource builds the mapping from the Database, Table, Column and
        ' Association attributes in this file; a Table attribute without a Name maps to a table
        ' named after the class.
        mappingSource = New System.Data.Linq.Mapping.AttributeMappingSource
    End Sub

    ''' <summary>
    ''' The string goes to the base DataContext as a connection string or database file path, and
    ''' the mapping comes from the shared attribute source.
    ''' </summary>
    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
        ' OnCreated is a partial method; if no other part of this class implements it, the call
        ' does nothing. Each constructor calls it last, after the base context is fully built.
        OnCreated
    End Sub

    ''' <summary>
    ''' Uses a connection object supplied by the caller instead of building one from a string; the
    ''' mapping still comes from the shared attribute source.
    ''' </summary>
    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub

    ''' <summary>
    ''' The mappingSource parameter shadows the shared field, so a caller can supply another
    ''' mapping, such as an XML one, in place of the attributes.
    ''' </summary>
    Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
        MyBase.New(connection, mappingSource)
        OnCreated
    End Sub

    Partial Private Sub OnCreated()
    End Sub

    ''' <summary>
    ''' GetTable returns the Table(Of T) for the entity type; LINQ queries start from it, and new
    ''' rows are queued on it with InsertOnSubmit. Every table property below follows the same
    ''' pattern.
    ''' </summary>
    Public ReadOnly Property AlertSettings() As System.Data.Linq.Table(Of AlertSettings)
        Get
            Return Me.GetTable(Of AlertSettings)()
        End Get
    End Property

    Public ReadOnly Property Bind() As System.Data.Linq.Table(Of Bind)
        Get
            Return Me.GetTable(Of Bind)()
        End Get
    End Property

    Public ReadOnly Property Casters() As System.Data.Linq.Table(Of Casters)
        Get
            Return Me.GetTable(Of Casters)()
        End Get
    End Property

    Public ReadOnly Property Keywords() As System.Data.Linq.Table(Of Keywords)
        Get
            Return Me.GetTable(Of Keywords)()
        End Get
    End Property

    Public ReadOnly Property LiveInfo() As System.Data.Linq.Table(Of LiveInfo)
        Get
            Return Me.GetTable(Of LiveInfo)()
        End Get
    End Property

    Public ReadOnly Property LivePrograms() As System.Data.Linq.Table(Of LivePrograms)
        Get
            Return Me.GetTable(Of LivePrograms)()
        End Get
    End Property

    Public ReadOnly Property OtherSites() As System.Data.Linq.Table(Of OtherSites)
        Get
            Return Me.GetTable(Of OtherSites)()
        End Get
    End Property

    Public ReadOnly Property Stations() As System.Data.Linq.Table(Of Stations)
        Get
            Return Me.GetTable(Of Stations)()
        End Get
    End Property

    Public ReadOnly Property SystemInfo() As System.Data.Linq.Table(Of SystemInfo)
        Get
            Return Me.GetTable(Of SystemInfo)()
        End Get
    End Property

    Public ReadOnly Property Tags() As System.Data.Linq.Table(Of Tags)
        Get
            Return Me.GetTable(Of Tags)()
        End Get
    End Property

End Class

<Table()> _
Partial Public Class AlertSettings
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' First half of a two-column primary key; the context tracks identity by the pair, so two
    ''' objects with the same AlertSettingsGuid and PluginGuid cannot both be attached to one
    ''' context.
    ''' </summary>
    Private _AlertSettingsGuid As System.Guid

    Private _PluginGuid As System.Guid

    ''' <summary>
    ''' OnCreated gives other parts of the class a place to initialize the entity, whether the
    ''' caller creates it or the context builds it from query results.
    ''' </summary>
    Public Sub New()
        MyBase.New
        OnCreated()
    End Sub

    <Column(Storage:="_AlertSettingsGuid", DbType:="UniqueIdentifier NOT NULL", IsPrimaryKey:=true)> _
    Public Property AlertSettingsGuid() As System.Guid
        Get
            Return Me._AlertSettingsGuid
        End Get
        Set
            ' Assigning the value already held returns without raising events, so repeated
            ' identical sets never mark the entity as modified.
            If ((Me._AlertSettingsGuid = value)  _
                        = false) Then
                Me.OnAlertSettingsGuidChanging(value)
                ' The order is fixed: the Changing hook still sees the old field, and
                ' PropertyChanging fires before the write so the change tracker can copy original
                ' values. Only then is the field written and PropertyChanged raised.
                Me.SendPropertyChanging
                Me._AlertSettingsGuid = value
                Me.SendPropertyChanged("AlertSettingsGuid")
                Me.OnAlertSettingsGuidChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Neither Guid key is marked as database generated, so the caller must assign both before the
    ''' entity is inserted.
    ''' </summary>
    <Column(Storage:="_PluginGuid", DbType:="UniqueIdentifier NOT NULL", IsPrimaryKey:=true)> _
    Public Property PluginGuid() As System.Guid
        Get
            Return Me._PluginGuid
        End Get
        Set
            If ((Me._PluginGuid = value)  _
                        = false) Then
                Me.OnPluginGuidChanging(value)
                Me.SendPropertyChanging
                Me._PluginGuid = value
                Me.SendPropertyChanged("PluginGuid")
                Me.OnPluginGuidChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' The DataContext listens to PropertyChanging to start tracking an entity's changes; with no
    ''' handlers attached, both Send methods below do nothing.
    ''' </summary>
    Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A single shared args object with an empty property name serves every PropertyChanging raise,
    ''' so writes allocate nothing here, but listeners cannot tell from it which property is about
    ''' to change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)

    Protected Overridable Sub SendPropertyChanging()
        ' PropertyChangingEvent is the hidden backing delegate Visual Basic creates for the event;
        ' testing it for Nothing skips the raise when nobody is subscribed.
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the changing notice, this one carries the name of the property that changed, created
    ''' fresh for each raise.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Partial Private Sub OnCreated()
    End Sub

    Partial Private Sub OnAlertSettingsGuidChanging(ByVal value As System.Guid)
    End Sub

    Partial Private Sub OnAlertSettingsGuidChanged()
    End Sub

    Partial Private Sub OnPluginGuidChanging(ByVal value As System.Guid)
    End Sub

    Partial Private Sub OnPluginGuidChanged()
    End Sub

End Class

<Table()> _
Partial Public Class Bind
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private _Id As Long

    Private _LiveInfoId As Long

    Private _TagsId As Long

    ''' <summary>
    ''' Holds the LiveInfo object matching LiveInfoId, loaded on first access through the context;
    ''' HasLoadedOrAssignedValue becomes True once it has been loaded or set through the LiveInfo
    ''' property.
    ''' </summary>
    Private _LiveInfo As System.Data.Linq.EntityRef(Of LiveInfo)

    Private _Tags As System.Data.Linq.EntityRef(Of Tags)

    Public Sub New()
        MyBase.New
        ' Both references start empty here so the association getters and setters can read Entity
        ' and HasLoadedOrAssignedValue before anything has been loaded.
        Me._LiveInfo = New System.Data.Linq.EntityRef(Of LiveInfo)
        Me._Tags = New System.Data.Linq.EntityRef(Of Tags)
        OnCreated()
    End Sub

    ''' <summary>
    ''' The database assigns this identity value, so it is left out of the INSERT; AutoSync.OnInsert
    ''' reads the generated number back into _Id after SubmitChanges inserts the row.
    ''' </summary>
    <Column(Storage:="_Id", AutoSync:=AutoSync.OnInsert, DbType:="BigInt NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)> _
    Public Property Id() As Long
        Get
            Return Me._Id
        End Get
        Set
            If ((Me._Id = value)  _
                        = false) Then
                Me.OnIdChanging(value)
                Me.SendPropertyChanging
                Me._Id = value
                Me.SendPropertyChanged("Id")
                Me.OnIdChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw foreign key to LiveInfo.Id; the LiveInfo property writes _LiveInfoId directly to keep it
    ''' matching the referenced object.
    ''' </summary>
    <Column(Storage:="_LiveInfoId", DbType:="BigInt NOT NULL")> _
    Public Property LiveInfoId() As Long
        Get
            Return Me._LiveInfoId
        End Get
        Set
            If ((Me._LiveInfoId = value)  _
                        = false) Then
                ' Once the LiveInfo object is loaded or assigned, the key can only change by
                ' assigning a different LiveInfo; setting the key throws instead, so object and
                ' key never disagree. Setting the value it already holds still passes, because the
                ' equality test comes first.
                If Me._LiveInfo.HasLoadedOrAssignedValue Then
                    Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException
                End If
                Me.OnLiveInfoIdChanging(value)
                Me.SendPropertyChanging
                Me._LiveInfoId = value
                Me.SendPropertyChanged("LiveInfoId")
                Me.OnLiveInfoIdChanged
            End If
        End Set
    End Property

    <Column(Storage:="_TagsId", DbType:="BigInt NOT NULL")> _
    Public Property TagsId() As Long
        Get
            Return Me._TagsId
        End Get
        Set
            If ((Me._TagsId = value)  _
                        = false) Then
                ' Same rule as LiveInfoId: once the Tags reference is loaded or assigned, change
                ' the Tags property rather than this key.
                If Me._Tags.HasLoadedOrAssignedValue Then
                    Throw New System.Data.Linq.ForeignKeyReferenceAlreadyHasValueException
                End If
                Me.OnTagsIdChanging(value)
                Me.SendPropertyChanging
                Me._TagsId = value
                Me.SendPropertyChanged("TagsId")
                Me.OnTagsIdChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' DeleteOnNull makes the context delete this Bind row at SubmitChanges when its LiveInfo is
    ''' set to Nothing, since LiveInfoId is a NOT NULL column.
    ''' </summary>
    <Association(Name:="LiveInfo_Bind", Storage:="_LiveInfo", ThisKey:="LiveInfoId", OtherKey:="Id", IsForeignKey:=true, DeleteOnNull:=true)> _
    Public Property LiveInfo() As LiveInfo
        Get
            Return Me._LiveInfo.Entity
        End Get
        Set
            Dim previousValue As LiveInfo = Me._LiveInfo.Entity
            ' The second test makes the first assignment always go through, even of Nothing or of
            ' the entity already cached, so the reference becomes assigned and later direct
            ' LiveInfoId sets are blocked.
            If ((Object.Equals(previousValue, value) = false)  _
                        OrElse (Me._LiveInfo.HasLoadedOrAssignedValue = false)) Then
                Me.SendPropertyChanging
                If (Not (previousValue) Is Nothing) Then
                    ' Entity is cleared before Remove because Remove calls the old LiveInfo's
                    ' detach_Bind, which sets this property to Nothing again; with Entity already
                    ' Nothing and the reference assigned, that nested call fails both tests and
                    ' returns instead of recursing.
                    Me._LiveInfo.Entity = Nothing
                    previousValue.Bind.Remove(Me)
                End If
                ' Example: a Bind under LiveInfo A with Id 5 is set to LiveInfo B with Id 7. It
                ' leaves A.Bind, joins B.Bind, and _LiveInfoId goes from 5 to 7. Only
                ' PropertyChanged("LiveInfo") is raised, not one for LiveInfoId.
                Me._LiveInfo.Entity = value
                If (Not (value) Is Nothing) Then
                    ' Add runs value's attach_Bind, which assigns Me back into this property;
                    ' Entity already equals value, so that nested set does nothing. The key is
                    ' then copied straight into the field because the LiveInfoId setter would
                    ' throw now that the reference is assigned.
                    value.Bind.Add(Me)
                    Me._LiveInfoId = value.Id
                Else
                    ' CType(Nothing, Long) is 0, so a Bind detached from its LiveInfo holds key 0
                    ' until it is reassigned or deleted through DeleteOnNull.
                    Me._LiveInfoId = CType(Nothing,Long)
                End If
                Me.SendPropertyChanged("LiveInfo")
            End If
        End Set
    End Property

    <Association(Name:="Tags_Bind", Storage:="_Tags", ThisKey:="TagsId", OtherKey:="Id", IsForeignKey:=true, DeleteOnNull:=true)> _
    Public Property Tags() As Tags
        Get
            Return Me._Tags.Entity
        End Get
        Set
            ' Same sequence as the LiveInfo setter for the Tags_Bind association: clear the
            ' reference and remove from the old Tags' Bind collection, assign, add to the new one.
            ' Then copy value.Id into _TagsId, or 0 when value is Nothing.
            Dim previousValue As Tags = Me._Tags.Entity
            If ((Object.Equals(previousValue, value) = false)  _
                        OrElse (Me._Tags.HasLoadedOrAssignedValue = false)) Then
                Me.SendPropertyChanging
                If (Not (previousValue) Is Nothing) Then
                    Me._Tags.Entity = Nothing
                    previousValue.Bind.Remove(Me)
                End If
                Me._Tags.Entity = value
                If (Not (value) Is Nothing) Then
                    value.Bind.Add(Me)
                    Me._TagsId = value.Id
                Else
                    Me._TagsId = CType(Nothing,Long)
                End If
                Me.SendPropertyChanged("Tags")
            End If
        End Set
    End Property

    Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)

    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Partial Private Sub OnCreated()
    End Sub

    Partial Private Sub OnIdChanging(ByVal value As Long)
    End Sub

    Partial Private Sub OnIdChanged()
    End Sub

    Partial Private Sub OnLiveInfoIdChanging(ByVal value As Long)
    End Sub

    Partial Private Sub OnLiveInfoIdChanged()
    End Sub

    Partial Private Sub OnTagsIdChanging(ByVal value As Long)
    End Sub

    Partial Private Sub OnTagsIdChanged()
    End Sub

End Class

<Table()> _
Partial Public Class Casters
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private _Id As Integer

    Private _Name As String

    Public Sub New()
        MyBase.New
        OnCreated()
    End Sub

    ''' <summary>
    ''' Not database generated, so the caller must choose an Id that is unique in the table before
    ''' inserting.
    ''' </summary>
    <Column(Storage:="_Id", DbType:="Int NOT NULL", IsPrimaryKey:=true)> _
    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set
            If ((Me._Id = value)  _
                        = false) Then
                Me.OnIdChanging(value)
                Me.SendPropertyChanging
                Me._Id = value
                Me.SendPropertyChanged("Id")
                Me.OnIdChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' The mapping declares at most 20 characters and no Nothing value; the setter itself checks
    ''' neither.
    ''' </summary>
    <Column(Storage:="_Name", DbType:="NVarChar(20) NOT NULL", CanBeNull:=false)> _
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set
            ' The shared String.Equals accepts Nothing on either side and compares ordinally, so a
            ' change that only alters letter case still counts as a change and raises both events.
            If (String.Equals(Me._Name, value) = false) Then
                Me.OnNameChanging(value)
                Me.SendPropertyChanging
                Me._Name = value
                Me.SendPropertyChanged("Name")
                Me.OnNameChanged
            End If
        End Set
    End Property

    Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)

    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Partial Private Sub OnCreated()
    End Sub

    Partial Private Sub OnIdChanging(ByVal value As Integer)
    End Sub

    Partial Private Sub OnIdChanged()
    End Sub

    Partial Private Sub OnNameChanging(ByVal value As String)
    End Sub

    Partial Private Sub OnNameChanged()
    End Sub

End Class

<Table()> _
Partial Public Class Keywords
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private _AlertSettingsGuid As System.Guid

    Private _Text As String

    Private _SearchTarget As Integer

    Private _SearchOptions As Integer

    Public Sub New()
        MyBase.New
        OnCreated()
    End Sub

    ''' <summary>
    ''' This Guid alone is the mapped primary key, so within one context each Keywords object must
    ''' carry a distinct AlertSettingsGuid.
    ''' </summary>
    <Column(Storage:="_AlertSettingsGuid", DbType:="UniqueIdentifier NOT NULL", IsPrimaryKey:=true)> _
    Public Property AlertSettingsGuid() As System.Guid
        Get
            Return Me._AlertSettingsGuid
        End Get
        Set
            If ((Me._AlertSettingsGuid = value)  _
                        = false) Then
                Me.OnAlertSettingsGuidChanging(value)
                Me.SendPropertyChanging
                Me._AlertSettingsGuid = value
                Me.SendPropertyChanged("AlertSettingsGuid")
                Me.OnAlertSettingsGuidChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' The mapping declares up to 2024 characters and forbids Nothing; the setter checks neither
    ''' limit.
    ''' </summary>
    <Column(Storage:="_Text", DbType:="NVarChar(2024) NOT NULL", CanBeNull:=false)> _
    Public Property Text() As String
        Get
            Return Me._Text
        End Get
        Set
            If (String.Equals(Me._Text, value) = false) Then
                Me.OnTextChanging(value)
                Me.SendPropertyChanging
                Me._Text = value
                Me.SendPropertyChanged("Text")
                Me.OnTextChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as a plain Integer with no range check in the setter, so any Integer value reaches
    ''' the database unchanged; the same holds for SearchOptions.
    ''' </summary>
    <Column(Storage:="_SearchTarget", DbType:="Int NOT NULL")> _
    Public Property SearchTarget() As Integer
        Get
            Return Me._SearchTarget
        End Get
        Set
            If ((Me._SearchTarget = value)  _
                        = false) Then
                Me.OnSearchTargetChanging(value)
                Me.SendPropertyChanging
                Me._SearchTarget = value
                Me.SendPropertyChanged("SearchTarget")
                Me.OnSearchTargetChanged
            End If
        End Set
    End Property

    <Column(Storage:="_SearchOptions", DbType:="Int NOT NULL")> _
    Public Property SearchOptions() As Integer
        Get
            Return Me._SearchOptions
        End Get
        Set
            If ((Me._SearchOptions = value)  _
                        = false) Then
                Me.OnSearchOptionsChanging(value)
                Me.SendPropertyChanging
                Me._SearchOptions = value
                Me.SendPropertyChanged("SearchOptions")
                Me.OnSearchOptionsChanged
            End If
        End Set
    End Property

    Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)

    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Partial Private Sub OnCreated()
    End Sub

    Partial Private Sub OnAlertSettingsGuidChanging(ByVal value As System.Guid)
    End Sub

    Partial Private Sub OnAlertSettingsGuidChanged()
    End Sub

    Partial Private Sub OnTextChanging(ByVal value As String)
    End Sub

    Partial Private Sub OnTextChanged()
    End Sub

    Partial Private Sub OnSearchTargetChanging(ByVal value As Integer)
    End Sub

    Partial Private Sub OnSearchTargetChanged()
    End Sub

    Partial Private Sub OnSearchOptionsChanging(ByVal value As Integer)
    End Sub

    Partial Private Sub OnSearchOptionsChanged()
    End Sub

End Class

<Table()> _
Partial Public Class LiveInfo
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private _Id As Long

    Private _StationId As String

    Private _Caster As String

    Private _RefTime As Date

    ''' <summary>
    ''' The Bind rows whose LiveInfoId points at this LiveInfo; it is the collection side of
    ''' Bind.LiveInfo, and the Bind setter adds to and removes from it.
    ''' </summary>
    Private _Bind As System.Data.Linq.EntitySet(Of Bind)

    Public Sub New()
        MyBase.New
        ' The two callbacks run when a Bind is added to or removed from the set, and set that
        ' Bind's LiveInfo so the child's reference and key follow the collection.
        Me._Bind = New System.Data.Linq.EntitySet(Of Bind)(AddressOf Me.attach_Bind, AddressOf Me.detach_Bind)
        OnCreated()
    End Sub

    ''' <summary>
    ''' Database identity like Bind.Id: left out of the INSERT and read back after SubmitChanges.
    ''' Bind rows copy this value into their LiveInfoId when attached.
    ''' </summary>
    <Column(Storage:="_Id", AutoSync:=AutoSync.OnInsert, DbType:="BigInt NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)> _
    Public Property Id() As Long
        Get
            Return Me._Id
        End Get
        Set
            If ((Me._Id = value)  _
                        = false) Then
                Me.OnIdChanging(value)
                Me.SendPropertyChanging
                Me._Id = value
                Me.SendPropertyChanged("Id")
                Me.OnIdChanged
            End If
        End Set
    End Property

    <Column(Storage:="_StationId", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
    Public Property StationId() As String
        Get
            Return Me._StationId
        End Get
        Set
            If (String.Equals(Me._StationId, value) = false) Then
                Me.OnStationIdChanging(value)
                Me.SendPropertyChanging
                Me._StationId = value
                Me.SendPropertyChanged("StationId")
                Me.OnStationIdChanged
            End If
        End Set
    End Property

    <Column(Storage:="_Caster", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
    Public Property Caster() As String
        Get
            Return Me._Caster
        End Get
        Set
            If (String.Equals(Me._Caster, value) = false) Then
                Me.OnCasterChanging(value)
                Me.SendPropertyChanging
                Me._Caster = value
                Me.SendPropertyChanged("Caster")
                Me.OnCasterChanged
            End If
        End Set
    End Property

    <Column(Storage:="_RefTime", DbType:="DateTime NOT NULL")> _
    Public Property RefTime() As Date
        Get
            Return Me._RefTime
        End Get
        Set
            ' Date equality compares ticks only, so assigning a value that differs only in its
            ' Kind raises no events and leaves the old value in place.
            If ((Me._RefTime = value)  _
                        = false) Then
                Me.OnRefTimeChanging(value)
                Me.SendPropertyChanging
                Me._RefTime = value
                Me.SendPropertyChanged("RefTime")
                Me.OnRefTimeChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key runs the other way from Bind's side: ThisKey is this Id and OtherKey is each Bind's
    ''' LiveInfoId, so this side is not the foreign key.
    ''' </summary>
    <Association(Name:="LiveInfo_Bind", Storage:="_Bind", ThisKey:="Id", OtherKey:="LiveInfoId")> _
    Public Property Bind() As EntitySet(Of Bind)
        Get
            Return Me._Bind
        End Get
        Set
            ' Assign copies value's items into the existing set, so the property keeps returning
            ' the same EntitySet object with its attach and detach callbacks in place.
            Me._Bind.Assign((value))
        End Set
    End Property

    Public Event PropertyChanging As System.ComponentModel.PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Shared emptyChangingEventArgs As System.ComponentModel.PropertyChangingEventArgs = New System.ComponentModel.PropertyChangingEventArgs(String.Empty)

    Protected Overridable Sub SendPropertyChanging()
        If (Not (Me.PropertyChangingEvent) Is Nothing) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If (Not (Me.PropertyChangedEvent) Is Nothing) Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Partial Private Sub OnCreated()
    End Sub

    Partial Private Sub OnIdChanging(ByVal value As Long)
    End Sub

    Partial Private Sub OnIdChanged()
    End Sub

    Partial Private Sub OnStationIdChanging(ByVal value As String)
    End Sub

    Partial Private Sub OnStationIdChanged()
    End Sub

    Partial Private Sub OnCasterChanging(ByVal value As String)
    End Sub

    Partial Private Sub OnCasterChanged()
    End Sub

    Partial Private Sub OnRefTimeChanging(ByVal value As Date)
    End Sub

    Partial Private Sub OnRefTimeChanged()
    End Sub

    ''' <summary>
    ''' Runs when a Bind is added: PropertyChanging is raised on this LiveInfo first. The Bind
    ''' setter then moves the child here, removing it from any earlier LiveInfo and copying this Id
    ''' into its key.
    ''' </summary>
    Private Sub attach_Bind(ByVal entity As Bind)
        Me.SendPropertyChanging
        entity.LiveInfo = Me
    End Sub

    ''' <summary>
    ''' Runs when a Bind is removed: setting the child's LiveInfo to Nothing sets its key to 0, and
    ''' DeleteOnNull deletes the child at the next SubmitChanges. When the removal comes from
    ''' Bind.LiveInfo moving the child elsewhere, this nested set does nothing and the child ends up
    ''' under its new parent.
    ''' </summary>
    Private Sub detach_Bind(ByVal entity As Bind)
        Me.SendPropertyChanging
        entity.LiveInfo = Nothing
    End Sub

End Class
