' Maps a LINQ to SQL link row joining one LiveInfo to one Tags object through two foreign-key
' columns, under its own database-generated Id. Each key column is paired with an entity
' reference. The reference's setter keeps the key, the reference and the parent's Bind collection
' in step. The raw key setters refuse changes once that reference is loaded or assigned.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace NamaAlert
<Table()> _
Public Class Bind
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Shared so every changing notification reuses one argument object with no property name.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _Id As Long

    Private _LiveInfoId As Long

    Private _TagsId As Long

    Private _LiveInfo As EntityRef(Of LiveInfo)

    Private _Tags As EntityRef(Of Tags)

    Public Sub New()
        MyBase.New
        Me._LiveInfo = New EntityRef(Of LiveInfo)
        Me._Tags = New EntityRef(Of Tags)
    End Sub

    ''' <summary>
    ''' The database fills this on insert and it is copied back after the submit, so new objects
    ''' carry 0 until then.
    ''' </summary>
    <Column(Storage:="_Id", AutoSync:=AutoSync.OnInsert, DbType:="BigInt NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)> _
    Public Property Id() As Long
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Long)
            If (Me._Id <> value) Then
                Me.SendPropertyChanging
                Me._Id = value
                Me.SendPropertyChanged("Id")
            End If
        End Set
    End Property

    <Column(Storage:="_LiveInfoId", DbType:="BigInt NOT NULL")> _
    Public Property LiveInfoId() As Long
        Get
            Return Me._LiveInfoId
        End Get
        Set(ByVal value As Long)
            If (Me._LiveInfoId <> value) Then
                ' Once LiveInfo is loaded or assigned, the key can change only through that
                ' property; e.g. after assigning a LiveInfo with Id 3, setting 5 here throws.
                If Me._LiveInfo.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException
                End If
                Me.SendPropertyChanging
                Me._LiveInfoId = value
                Me.SendPropertyChanged("LiveInfoId")
            End If
        End Set
    End Property

    <Column(Storage:="_TagsId", DbType:="BigInt NOT NULL")> _
    Public Property TagsId() As Long
        Get
            Return Me._TagsId
        End Get
        Set(ByVal value As Long)
            If (Me._TagsId <> value) Then
                If Me._Tags.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException
                End If
                Me.SendPropertyChanging
                Me._TagsId = value
                Me.SendPropertyChanged("TagsId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DeleteOnNull: clearing this reference marks the Bind row for deletion at submit.
    ''' </summary>
    <Association(Name:="LiveInfo_Bind", Storage:="_LiveInfo", ThisKey:="LiveInfoId", OtherKey:="Id", IsForeignKey:=true, DeleteOnNull:=true)> _
    Public Property LiveInfo() As LiveInfo
        Get
            Return Me._LiveInfo.Entity
        End Get
        Set(ByVal value As LiveInfo)
            Dim previousValue As LiveInfo = Me._LiveInfo.Entity
            ' The second test lets the first assignment run even for Nothing or an equal value, so
            ' the reference becomes marked as assigned.
            If ((Object.Equals(previousValue, value) = false) _
                        OrElse (Me._LiveInfo.HasLoadedOrAssignedValue = false)) Then
                Me.SendPropertyChanging
                If (Not (previousValue) Is Nothing) Then
                    ' Cleared before Remove because LiveInfo's detach callback sets this property
                    ' to Nothing; that call then sees Nothing on both sides and returns instead of
                    ' recursing.
                    Me._LiveInfo.Entity = Nothing
                    previousValue.Bind.Remove(Me)
                End If
                ' Stored before Add for the same reason: the attach callback sets LiveInfo = Me,
                ' which now equals the stored entity and stops at once.
                Me._LiveInfo.Entity = value
                If (Not (value) Is Nothing) Then
                    value.Bind.Add(Me)
                    Me._LiveInfoId = value.Id
                Else
                    ' Zero marks no parent; with DeleteOnNull the row is then deleted on submit
                    ' rather than saved with key 0.
                    Me._LiveInfoId =  0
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
        Set(ByVal value As Tags)
            ' Same order as LiveInfo: clear the entity before leaving the old Tags set, and store
            ' the new one before joining its Bind set.
            Dim previousValue As Tags = Me._Tags.Entity
            If ((Object.Equals(previousValue, value) = false) _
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
                    Me._TagsId =  0
                End If
                Me.SendPropertyChanged("Tags")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised before the field is overwritten, which a tracking data context uses to note the
    ''' original state.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
                    AndAlso true) Then
            RaiseEvent PropertyChanging(Me,  Bind.emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing) _
                    AndAlso true) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class
End Namespace
