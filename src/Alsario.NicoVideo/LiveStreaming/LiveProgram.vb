' Holds what is known about one live program: scalar details, kind flags, a link and the hosting
' station. Every scalar setter also ORs its bit into AvailableProperties, so callers can tell an
' assigned value from a field still at its default, such as a CasterId of 0. Clone relies on those
' bits and copies only the flagged values, so the copy reports the same availability. The station
' lives in a Friend InternalBuilder; anyone can read it through Station, but only code in the
' assembly can assign it.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Namespace LiveStreaming
<DataContract()>
Public Class LiveProgram
    Inherits IdObject
    Implements ICloneable

#Region "Constants"

    ''' <summary>
    ''' The Uri getter fills this with the program's Id when no Uri was assigned.
    ''' </summary>
    Private Const LiveProgramUrlFormat As String = "http://live.nicovideo.jp/watch/{0}"

#End Region

#Region "Fields"

    Private _Title As String
    Private _Description As String
    Private _CasterName As String
    Private _CasterId As Integer
    Private _VisitorCount As Integer
    Private _CommentCount As Integer
    Private _StartDateTime As DateTime
    Private _OfficialTag As String
    ''' <summary>
    ''' Bit set of the properties that were assigned; bits are only ever added, never cleared.
    ''' </summary>
    Private _AvailableProperties As LiveProgramProperties
    Private _Kinds As LiveProgramKinds
    Private _Uri As Uri
    ''' <summary>
    ''' Created with the object and never replaced; only code in the assembly can change the station
    ''' through it.
    ''' </summary>
    Friend Builder As New InternalBuilder

#End Region

#Region "Constructors"

    Public Sub New(ByVal liveId As Id)

        MyBase.New(liveId)

    End Sub

    ''' <summary>
    ''' The base constructor runs first, then the station is built from the prefix: co gives a
    ''' Community, ch gives a Channel, and any other prefix leaves Station Nothing. A null stationId
    ''' throws ArgumentNullException.
    ''' </summary>
    Public Sub New(ByVal liveId As Id, ByVal stationId As Id)

        Me.New(liveId)
        If stationId Is Nothing Then

            Throw New ArgumentNullException("stationId")

        End If

        Select Case stationId.Prefix
            Case "co"
                Me.Builder.Station = New Community(stationId)
            Case "ch"
                Me.Builder.Station = New Channel(stationId)
        End Select

    End Sub

#End Region

#Region "Properties"

    Public Property Title As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            ' Every setter below follows the same pattern: store the value, then mark the matching
            ' bit.
            Me._Title = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Title
        End Set
    End Property

    Public Property Description As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Description
        End Set
    End Property

    Public Property CasterName As String
        Get
            Return Me._CasterName
        End Get
        Set(ByVal value As String)
            Me._CasterName = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.CasterName
        End Set
    End Property

    Public Property CasterId As Integer
        Get
            Return Me._CasterId
        End Get
        Set(ByVal value As Integer)
            Me._CasterId = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.CasterId
        End Set
    End Property

    Public Property VisitorCount As Integer
        Get
            Return Me._VisitorCount
        End Get
        Set(ByVal value As Integer)
            Me._VisitorCount = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.VisitorCount
        End Set
    End Property

    Public Property CommentCount As Integer
        Get
            Return Me._CommentCount
        End Get
        Set(ByVal value As Integer)
            Me._CommentCount = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.CommentCount
        End Set
    End Property

    Public Property StartDateTime As DateTime
        Get
            Return Me._StartDateTime
        End Get
        Set(ByVal value As DateTime)
            Me._StartDateTime = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.StartDateTime
        End Set
    End Property

    Public Property OfficialTag As String
        Get
            Return Me._OfficialTag
        End Get
        Set(ByVal value As String)
            Me._OfficialTag = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.OfficialTag
        End Set
    End Property

    Public ReadOnly Property AvailableProperties As LiveProgramProperties
        Get
            Return Me._AvailableProperties
        End Get
    End Property

    ''' <summary>
    ''' Setting Kinds marks it as available; the Is* toggles below change _Kinds directly and do
    ''' not.
    ''' </summary>
    Public Property Kinds As LiveProgramKinds
        Get
            Return Me._Kinds
        End Get
        Set(ByVal value As LiveProgramKinds)
            Me._Kinds = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Kinds
        End Set
    End Property

    ''' <summary>
    ''' Derived from the MemberOnly bit of Kinds, hence excluded from XML serialization. Setting
    ''' True ORs the bit in and False masks it out, leaving the other bits untouched; the three
    ''' toggles below work the same way.
    ''' </summary>
    <XmlIgnore()>
    Public Property IsMemberOnly As Boolean
        Get
            Return (Me._Kinds And LiveProgramKinds.MemberOnly) = LiveProgramKinds.MemberOnly
        End Get
        Set(value As Boolean)
            If value Then Me._Kinds = Me._Kinds Or LiveProgramKinds.MemberOnly Else Me._Kinds = Me._Kinds And Not LiveProgramKinds.MemberOnly
        End Set
    End Property

    <XmlIgnore()>
    Public Property IsFace As Boolean
        Get
            Return (Me._Kinds And LiveProgramKinds.Face) = LiveProgramKinds.Face
        End Get
        Set(value As Boolean)
            If value Then Me._Kinds = Me._Kinds Or LiveProgramKinds.Face Else Me._Kinds = Me._Kinds And Not LiveProgramKinds.Face
        End Set
    End Property

    <XmlIgnore()>
    Public Property IsTotsu As Boolean
        Get
            Return (Me._Kinds And LiveProgramKinds.Totsu) = LiveProgramKinds.Totsu
        End Get
        Set(value As Boolean)
            If value Then Me._Kinds = Me._Kinds Or LiveProgramKinds.Totsu Else Me._Kinds = Me._Kinds And Not LiveProgramKinds.Totsu
        End Set
    End Property

    <XmlIgnore()>
    Public Property IsReserved As Boolean
        Get
            Return (Me._Kinds And LiveProgramKinds.Reserved) = LiveProgramKinds.Reserved
        End Get
        Set(value As Boolean)
            If value Then Me._Kinds = Me._Kinds Or LiveProgramKinds.Reserved Else Me._Kinds = Me._Kinds And Not LiveProgramKinds.Reserved
        End Set
    End Property

    Public Property Uri As Uri
        Get
            ' With no Uri assigned, each call builds a new Uri from the format and leaves both the
            ' field and the Uri bit unset.
            If Me._Uri Is Nothing Then Return New Uri(String.Format(LiveProgramUrlFormat, Me.Id))
            Return Me._Uri

        End Get
        Set(value As Uri)
            Me._Uri = value
            Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Uri
        End Set
    End Property

    Public ReadOnly Property Station As IdObject
        Get
            Return Me.Builder.Station
        End Get
    End Property

#End Region

#Region "Protected Constructors"


#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds a new LiveProgram from the Id alone, then replays the flagged setters, which sets the
    ''' same bits on the copy. Kinds bits that were set only through the Is* toggles are not copied
    ''' unless the Kinds bit is set. An unassigned Uri is not copied either; the clone computes the
    ''' same default.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone

        Dim p As New LiveProgram(Me.Id)
        If (Me.AvailableProperties And LiveProgramProperties.Title) = LiveProgramProperties.Title Then p.Title = Me.Title
        If (Me.AvailableProperties And LiveProgramProperties.Description) = LiveProgramProperties.Description Then p.Description = Me.Description
        If (Me.AvailableProperties And LiveProgramProperties.CasterName) = LiveProgramProperties.CasterName Then p.CasterName = Me.CasterName
        If (Me.AvailableProperties And LiveProgramProperties.CasterId) = LiveProgramProperties.CasterId Then p.CasterId = Me.CasterId
        If (Me.AvailableProperties And LiveProgramProperties.VisitorCount) = LiveProgramProperties.VisitorCount Then p.VisitorCount = Me.VisitorCount
        If (Me.AvailableProperties And LiveProgramProperties.CommentCount) = LiveProgramProperties.CommentCount Then p.CommentCount = Me.CommentCount
        If (Me.AvailableProperties And LiveProgramProperties.StartDateTime) = LiveProgramProperties.StartDateTime Then p.StartDateTime = Me.StartDateTime
        If (Me.AvailableProperties And LiveProgramProperties.OfficialTag) = LiveProgramProperties.OfficialTag Then p.OfficialTag = Me.OfficialTag
        If (Me.AvailableProperties And LiveProgramProperties.Kinds) = LiveProgramProperties.Kinds Then p.Kinds = Me.Kinds
        If (Me.AvailableProperties And LiveProgramProperties.Uri) = LiveProgramProperties.Uri Then p.Uri = Me.Uri

        ' A new Community or Channel with the same name and icon is created, so the clone does not
        ' share the station object. A program without a station gives a clone without one.
        Select Case Me.Station?.Id.Prefix
            Case "co"
                Dim s As New Community(Me.Station.Id)
                ' Implicit narrowing from IdObject: throws InvalidCastException if a station with
                ' a co prefix is not a Community, which the two-argument constructor never
                ' produces.
                Dim c As Community = Me.Station
                s.Name = c.Name
                s.IconUri = c.IconUri
                p.Builder.Station = s
            Case "ch"
                Dim s As New Channel(Me.Station.Id)
                Dim c As Channel = Me.Station
                s.Name = c.Name
                s.IconUri = c.IconUri
                p.Builder.Station = s

        End Select

        Return p

    End Function

#End Region

#Region "Internal Class InternalBuilder"

    ''' <summary>
    ''' Holds values that only code in the assembly may set; LiveProgram reads Station from it.
    ''' </summary>
    Friend NotInheritable Class InternalBuilder

#Region "Properties"

        Public Property Station As IdObject

#End Region

    End Class

#End Region


End Class
End Namespace
