' Maps a LINQ to SQL row pairing a station id and a caster name with a reference time, under a
' database-generated Id. Its Bind collection holds the link rows pointing at it. Adding to or
' removing from that set runs attach_Bind or detach_Bind, which set each link's LiveInfo
' reference. That setter in turn updates the link's key column.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace NamaAlert
<Table()> _
Public Class LiveInfo
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _Id As Long

    Private _StationId As String

    Private _Caster As String

    Private _RefTime As Date

    Private _Bind As EntitySet(Of Bind)

    Public Sub New()
        MyBase.New
        ' The callbacks make changes made from this side update each Bind's reference and key too.
        Me._Bind = New EntitySet(Of Bind)(AddressOf Me.attach_Bind, AddressOf Me.detach_Bind)
    End Sub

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

    ''' <summary>
    ''' The shared String.Equals handles Nothing on either side, so setting the same text again, or
    ''' Nothing over Nothing, raises no events and leaves the row unmodified.
    ''' </summary>
    <Column(Storage:="_StationId", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
    Public Property StationId() As String
        Get
            Return Me._StationId
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._StationId, value) = false) Then
                Me.SendPropertyChanging
                Me._StationId = value
                Me.SendPropertyChanged("StationId")
            End If
        End Set
    End Property

    <Column(Storage:="_Caster", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
    Public Property Caster() As String
        Get
            Return Me._Caster
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Caster, value) = false) Then
                Me.SendPropertyChanging
                Me._Caster = value
                Me.SendPropertyChanged("Caster")
            End If
        End Set
    End Property

    <Column(Storage:="_RefTime", DbType:="DateTime NOT NULL")> _
    Public Property RefTime() As Date
        Get
            Return Me._RefTime
        End Get
        Set(ByVal value As Date)
            ' Date inequality compares ticks only, so a value differing just in Kind counts as
            ' unchanged.
            If (Me._RefTime <> value) Then
                Me.SendPropertyChanging
                Me._RefTime = value
                Me.SendPropertyChanged("RefTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The reverse side of the Bind foreign key: the rows whose LiveInfoId equals this Id.
    ''' </summary>
    <Association(Name:="LiveInfo_Bind", Storage:="_Bind", ThisKey:="Id", OtherKey:="LiveInfoId")> _
    Public Property Bind() As EntitySet(Of Bind)
        Get
            Return Me._Bind
        End Get
        Set(ByVal value As EntitySet(Of Bind))
            ' Assign replaces the contents of the existing set instead of swapping the object, so
            ' the attach and detach callbacks stay wired.
            Me._Bind.Assign(value)
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
                    AndAlso true) Then
            RaiseEvent PropertyChanging(Me,  LiveInfo.emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing) _
                    AndAlso true) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Private Sub attach_Bind(ByVal entity As Bind)
        ' Notifies before the link row's reference moves to this object; the Bind setter skips the
        ' work if it already points here.
        Me.SendPropertyChanging
        entity.LiveInfo = Me
    End Sub

    Private Sub detach_Bind(ByVal entity As Bind)
        Me.SendPropertyChanging
        entity.LiveInfo = Nothing
    End Sub
End Class
End Namespace
