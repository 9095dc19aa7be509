' Turns a live program's player-status XML reply into a start time, a MediaServer and a
' PlayerStatusUser. The text comes either from the string constructor or Parse, which parse it at
' once, or from Fill(), which downloads the reply for LiveId with GetContent. Both routes hand the
' text to the private Fill. That Fill checks the root status, reads the stream, ms and user
' elements in turn, and sets Filled only when all of them succeed. User, StartDateTime and
' StartUnixTime throw InvalidOperationException until Filled is true, so an instance built from an
' id and a cookie needs Fill() first.
Imports System.Net
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Linq
Namespace LiveStreaming
Public Class PlayerStatus
    Inherits LiveClientBase
    ''' <summary>
    ''' {0} receives LiveId through String.Format as the v query value.
    ''' </summary>
    Protected Const PlayerStatusUrlFormat As String = "http://live.nicovideo.jp/api/getplayerstatus?v={0}"
    ''' <summary>
    ''' Set only at the end of a successful private Fill; the guarded getters read it.
    ''' </summary>
    Private Filled As Boolean

#Region " Parse "

    Private _User As PlayerStatusUser
    Private _StartDateTime As DateTime
    Private _StartUnixTime As Long
    Private _MediaServer As MediaServer


    ''' <summary>
    ''' Only hands the id and cookie to the base; no request is made until Fill() is called.
    ''' </summary>
    Public Sub New(ByVal id As Id, ByVal cookie As Cookie)
        MyBase.New(id, cookie)
    End Sub
    ''' <summary>
    ''' Parses immediately, so malformed XML or a non-OK reply surfaces as an exception from the
    ''' constructor.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub New(ByVal xmlDocumentText As String)
        If xmlDocumentText Is Nothing Then _
        Throw New ArgumentNullException("xmlDocumentText")
        Me.Fill(xmlDocumentText)
    End Sub

    <CLSCompliant(False)>
    Public Sub New(ByVal document As IXPathNavigable)
        Throw New NotSupportedException()
    End Sub
    ''' <summary>
    ''' Shadows hides any inherited Parse, so this one returns a PlayerStatus.
    ''' </summary>
    Public Shadows Shared Function Parse(ByVal xmlDocumentText As String) As PlayerStatus
        If xmlDocumentText Is Nothing Then _
        Throw New ArgumentNullException("xmlDocumentText")
        Return New PlayerStatus(xmlDocumentText)
    End Function


    ''' <summary>
    ''' Downloads the reply for the current LiveId and runs the same parsing as the string
    ''' constructor; calling it again overwrites the stored values.
    ''' </summary>
    Public Sub Fill()
        Dim xmlDocumentText As String = GetContent(New Uri(String.Format(PlayerStatusUrlFormat, LiveId)))
        Me.Fill(xmlDocumentText)
    End Sub
    Private Sub Fill(ByVal xmlDocumentText As String)

        Dim playerStatusDocument As XDocument = Nothing
        Dim namespc As XNamespace = XNamespace.Get("")
        Dim getPlayerStatusElementName As XName = namespc.GetName("getplayerstatus")
        Dim statusAttributeName As XName = namespc.GetName("status")
        Dim errorElementName As XName = namespc.GetName("error")
        Dim codeElementName As XName = namespc.GetName("code")
        Dim descriptionElementName As XName = namespc.GetName("description")
        Dim streamElementName As XName = namespc.GetName("stream")
        Dim startTimeElementName As XName = namespc.GetName("start_time")
        Dim msElementName As XName = namespc.GetName("ms")
        Dim portElementName As XName = namespc.GetName("port")
        Dim addrElementName As XName = namespc.GetName("addr")
        Dim threadElementName As XName = namespc.GetName("thread")
        Dim userElementName As XName = namespc.GetName("user")
        Dim userIdElementName As XName = namespc.GetName("user_id")
        Dim roomLabelElementName As XName = namespc.GetName("room_label")
        Dim roomSeatNoElementName As XName = namespc.GetName("room_seetno")
        Dim userAgeElementName As XName = namespc.GetName("userAge")
        Dim userSexElementName As XName = namespc.GetName("userSex")
        Dim userPrefectureElementName As XName = namespc.GetName("userPrefecture")
        Dim nickNameElementName As XName = namespc.GetName("nickname")
        Dim isPremiumElementName As XName = namespc.GetName("is_premium")
        Dim isJoinElementName As XName = namespc.GetName("is_join")
        Dim port As Integer

        Try
            playerStatusDocument = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            Throw New NicoVideoException(Nothing, ex)
        End Try
        ' ToUpperInvariant makes the check case-insensitive, so status="ok" also passes; any other
        ' status goes to the error branch, and the exception carries the status text, error code
        ' and error description.
        If Not String.Equals( _
        playerStatusDocument.Elements(getPlayerStatusElementName).AttributeValue(statusAttributeName).ToUpperInvariant(), "OK" _
        ) Then

            Dim errorElement As IEnumerable(Of XElement) = playerStatusDocument _
            .Elements(getPlayerStatusElementName) _
            .Elements(errorElementName)
            Throw New NicoVideoException( _
            playerStatusDocument.Elements(getPlayerStatusElementName).AttributeValue(statusAttributeName) _
            , errorElement.Elements(codeElementName).Value _
            , errorElement.Elements(descriptionElementName).Value _
            , Nothing)
        End If

        Dim startUnixTimeString As String = playerStatusDocument _
        .Elements(getPlayerStatusElementName) _
        .Elements(streamElementName) _
        .Elements(startTimeElementName) _
        .Value

        ' If the start time text is Nothing, _StartUnixTime keeps its previous value; a
        ' non-numeric text makes TryParse store 0.
        If startUnixTimeString IsNot Nothing Then
            Long.TryParse(startUnixTimeString, _StartUnixTime)
        End If
        ' Seconds are added to a UTC epoch, so StartDateTime is UTC: 3600 gives one hour past the
        ' epoch, and a failed parse (0) gives the epoch itself.
        _StartDateTime = (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).AddSeconds(_StartUnixTime)

        ' Only format and overflow failures of the port text are caught; both are rewrapped with
        ' the status and error details and keep the parse exception as inner.
        Try
            port = Integer.Parse(playerStatusDocument _
            .Elements(getPlayerStatusElementName) _
            .Elements(msElementName) _
            .Elements(portElementName) _
            .Value)
        Catch ex As FormatException
            Throw New NicoVideoException( _
            playerStatusDocument.Elements(getPlayerStatusElementName).AttributeValue(statusAttributeName) _
            , playerStatusDocument.Elements(getPlayerStatusElementName).Elements(errorElementName).Elements(codeElementName).Value _
            , playerStatusDocument.Elements(getPlayerStatusElementName).Elements(errorElementName).Elements(descriptionElementName).Value _
            , ex)
        Catch ex As OverflowException
            Throw New NicoVideoException( _
            playerStatusDocument.Elements(getPlayerStatusElementName).AttributeValue(statusAttributeName) _
            , playerStatusDocument.Elements(getPlayerStatusElementName).Elements(errorElementName).Elements(codeElementName).Value _
            , playerStatusDocument.Elements(getPlayerStatusElementName).Elements(errorElementName).Elements(descriptionElementName).Value _
            , ex)
        End Try

        _MediaServer = New MediaServer( _
        playerStatusDocument.Elements(getPlayerStatusElementName).Elements(msElementName).Elements(addrElementName).Value _
        , port _
        , playerStatusDocument.Elements(getPlayerStatusElementName).Elements(msElementName).Elements(threadElementName).Value _
        )

        Dim userElements As IEnumerable(Of XElement) = playerStatusDocument _
        .Elements(getPlayerStatusElementName) _
        .Elements(userElementName)

        ' The user Id comes from the user_id text; the other fields are written into the user's
        ' builder afterwards.
        _User = New PlayerStatusUser( _
        New Id(userElements.Elements(userIdElementName).Value) _
        )
        _User.Builder.RoomLabel = userElements.Elements(roomLabelElementName).Value
        ' VB passes a property ByRef by copying it in and writing it back, so an empty or
        ' non-numeric value leaves 0 in the builder property.
        Integer.TryParse(userElements.Elements(roomSeatNoElementName).Value, _User.Builder.RoomSeatNo)
        Integer.TryParse(userElements.Elements(userAgeElementName).Value, _User.Builder.Age)
        Integer.TryParse(userElements.Elements(userSexElementName).Value, _User.Builder.Sex)
        Integer.TryParse(userElements.Elements(userPrefectureElementName).Value, _User.Builder.PrefectureId)
        ' The nickname goes to the Name member inherited from User, not into the builder.
        _User.Name = userElements.Elements(nickNameElementName).Value
        ' Only the exact text "1" gives True; a missing element or any other text gives False.
        _User.Builder.IsPremium = userElements.Elements(isPremiumElementName).Value = "1"
        _User.Builder.Joined = userElements.Elements(isJoinElementName).Value = "1"

        ' Reached only when every step above succeeded, so an exception thrown earlier leaves
        ' Filled false on a fresh instance.
        Filled = True
    End Sub

#End Region ' Parse

#Region " Properties "

    Protected Sub RaiseExceptionIfNecessary()
        If Not Filled Then Throw New InvalidOperationException()
    End Sub

    Public ReadOnly Property User As PlayerStatusUser
        Get
            Me.RaiseExceptionIfNecessary()
            Return _User
        End Get
    End Property

    Public ReadOnly Property StartDateTime As DateTime
        Get
            Me.RaiseExceptionIfNecessary()
            Return _StartDateTime
        End Get
    End Property
    Public ReadOnly Property StartUnixTime As Long
        Get
            Me.RaiseExceptionIfNecessary()
            Return _StartUnixTime
        End Get
    End Property
    ''' <summary>
    ''' This getter calls no guard, so before a successful Fill it returns Nothing instead of
    ''' throwing.
    ''' </summary>
    Public ReadOnly Property MediaServer As MediaServer
        Get
            Return _MediaServer
        End Get
    End Property

#End Region ' Properties

End Class
End Namespace
