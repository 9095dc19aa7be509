' Maps a LINQ to SQL row describing one program: title, full and short text, caster, visitor and
' comment counts, start time, tag, two flags, station id and the time it was crawled. The key is a
' plain Int that the caller supplies rather than a generated value, and the class has no
' associations. Each setter compares the new value with the stored one. Only on a difference does
' it raise PropertyChanging, store the value, then raise PropertyChanged with the property's name.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace NamaAlert
<Table()> _
Public Class LivePrograms
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' One shared argument object for every changing notification; its empty name reports no
    ''' specific property.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _Id As Integer

    Private _Title As String

    Private _Content As String

    Private _ShortContent As String

    Private _Caster As String

    Private _VisitorCount As Integer

    Private _CommentCount As Integer

    Private _StartDateTime As Date

    Private _Tag As String

    Private _IsMemberOnly As Boolean

    Private _IsFace As Boolean

    Private _StationId As String

    Private _CrawlingDateTime As Date

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Not IsDbGenerated, so Id must be set before insert; two new objects left at 0 would share
    ''' the same key.
    ''' </summary>
    <Column(Storage:="_Id", DbType:="Int NOT NULL", IsPrimaryKey:=true)> _
    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Integer)
            If (Me._Id <> value) Then
                Me.SendPropertyChanging
                Me._Id = value
                Me.SendPropertyChanged("Id")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setters do not check lengths, so the 128-character limit is met only by what callers
    ''' pass in.
    ''' </summary>
    <Column(Storage:="_Title", DbType:="NVarChar(128) NOT NULL", CanBeNull:=false)> _
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Title, value) = false) Then
                Me.SendPropertyChanging
                Me._Title = value
                Me.SendPropertyChanged("Title")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Content is up to 2024 characters in the column type; nothing here trims longer text.
    ''' </summary>
    <Column(Storage:="_Content", DbType:="NVarChar(2024) NOT NULL", CanBeNull:=false)> _
    Public Property Content() As String
        Get
            Return Me._Content
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Content, value) = false) Then
                Me.SendPropertyChanging
                Me._Content = value
                Me.SendPropertyChanged("Content")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ShortContent is a separate column capped at 100; nothing here derives it from Content.
    ''' </summary>
    <Column(Storage:="_ShortContent", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false)> _
    Public Property ShortContent() As String
        Get
            Return Me._ShortContent
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ShortContent, value) = false) Then
                Me.SendPropertyChanging
                Me._ShortContent = value
                Me.SendPropertyChanged("ShortContent")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the only string column without NOT NULL, so Caster may be Nothing; String.Equals
    ''' treats Nothing and Nothing as equal.
    ''' </summary>
    <Column(Storage:="_Caster", DbType:="NVarChar(20)")> _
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

    ''' <summary>
    ''' Counts are stored as given; an unchanged count, e.g. 120 set over 120, raises no events and
    ''' leaves the row unmodified.
    ''' </summary>
    <Column(Storage:="_VisitorCount", DbType:="Int NOT NULL")> _
    Public Property VisitorCount() As Integer
        Get
            Return Me._VisitorCount
        End Get
        Set(ByVal value As Integer)
            If (Me._VisitorCount <> value) Then
                Me.SendPropertyChanging
                Me._VisitorCount = value
                Me.SendPropertyChanged("VisitorCount")
            End If
        End Set
    End Property

    <Column(Storage:="_CommentCount", DbType:="Int NOT NULL")> _
    Public Property CommentCount() As Integer
        Get
            Return Me._CommentCount
        End Get
        Set(ByVal value As Integer)
            If (Me._CommentCount <> value) Then
                Me.SendPropertyChanging
                Me._CommentCount = value
                Me.SendPropertyChanged("CommentCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date inequality compares ticks, so a value equal in ticks but differing in Kind is treated
    ''' as unchanged.
    ''' </summary>
    <Column(Storage:="_StartDateTime", DbType:="DateTime NOT NULL")> _
    Public Property StartDateTime() As Date
        Get
            Return Me._StartDateTime
        End Get
        Set(ByVal value As Date)
            If (Me._StartDateTime <> value) Then
                Me.SendPropertyChanging
                Me._StartDateTime = value
                Me.SendPropertyChanged("StartDateTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A single tag string of up to 30 characters, compared case-sensitively by String.Equals when
    ''' deciding whether it changed.
    ''' </summary>
    <Column(Storage:="_Tag", DbType:="NVarChar(30) NOT NULL", CanBeNull:=false)> _
    Public Property Tag() As String
        Get
            Return Me._Tag
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Tag, value) = false) Then
                Me.SendPropertyChanging
                Me._Tag = value
                Me.SendPropertyChanged("Tag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bit columns map to Boolean; the &lt;&gt; test skips reassigning the same flag.
    ''' </summary>
    <Column(Storage:="_IsMemberOnly", DbType:="Bit NOT NULL")> _
    Public Property IsMemberOnly() As Boolean
        Get
            Return Me._IsMemberOnly
        End Get
        Set(ByVal value As Boolean)
            If (Me._IsMemberOnly <> value) Then
                Me.SendPropertyChanging
                Me._IsMemberOnly = value
                Me.SendPropertyChanged("IsMemberOnly")
            End If
        End Set
    End Property

    <Column(Storage:="_IsFace", DbType:="Bit NOT NULL")> _
    Public Property IsFace() As Boolean
        Get
            Return Me._IsFace
        End Get
        Set(ByVal value As Boolean)
            If (Me._IsFace <> value) Then
                Me.SendPropertyChanging
                Me._IsFace = value
                Me.SendPropertyChanged("IsFace")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Station ids here are capped at 20 characters, against 100 in LiveInfo.
    ''' </summary>
    <Column(Storage:="_StationId", DbType:="NVarChar(20) NOT NULL", CanBeNull:=false)> _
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

    ''' <summary>
    ''' Stored alongside StartDateTime as a separate time; both are DateTime and non-null.
    ''' </summary>
    <Column(Storage:="_CrawlingDateTime", DbType:="DateTime NOT NULL")> _
    Public Property CrawlingDateTime() As Date
        Get
            Return Me._CrawlingDateTime
        End Get
        Set(ByVal value As Date)
            If (Me._CrawlingDateTime <> value) Then
                Me.SendPropertyChanging
                Me._CrawlingDateTime = value
                Me.SendPropertyChanged("CrawlingDateTime")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raised before each real change so a tracking data context can record the original state.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
                    AndAlso true) Then
            RaiseEvent PropertyChanging(Me,  LivePrograms.emptyChangingEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Raised after the store with the property's name; no event is raised when the value was
    ''' equal.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing) _
                    AndAlso true) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class
End Namespace
