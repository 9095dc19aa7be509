' Fetches a live program's stream-info reply and keeps four values from it: the title and
' description under streaminfo, and the community name and thumbnail under communityinfo. The
' constructor only stores the id. Fill() formats the id into the URL, downloads the reply with
' GetContent and passes the text to the private Fill. That Fill throws NicoVideoException for
' malformed XML or a non-OK status before copying any value. The properties do no check of their
' own and return Nothing until a Fill succeeds.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Linq
Public Class StreamInfo
    Inherits ClientBase
    Private _LiveId As Id
    ''' <summary>
    ''' The id is placed as a path segment rather than as a query value.
    ''' </summary>
    Protected Const StreamInfoUrlFormat As String = "http://live.nicovideo.jp/api/getstreaminfo/{0}"
    Private Filled As Boolean

#Region " Parse "

    Private _Title As String
    Private _Description As String
    Private _StationName As String
    Private _StationIconUri As Uri

    Public ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property
    Public ReadOnly Property StationName As String
        Get
            Return _StationName
        End Get
    End Property
    Public ReadOnly Property StationIconUri As Uri
        Get
            Return _StationIconUri
        End Get
    End Property

    ''' <summary>
    ''' Takes no cookie; only the id is kept, for use by Fill.
    ''' </summary>
    Public Sub New(ByVal liveId As Id)
        Me._LiveId = liveId
    End Sub

    Public Sub Fill()
        Dim xmlDocumentText As String = GetContent(New Uri(String.Format(StreamInfoUrlFormat, _LiveId)))
        Me.Fill(xmlDocumentText)
    End Sub
    Private Sub Fill(ByVal xmlDocumentText As String)

        Dim statusDocument As XDocument = Nothing
        Dim namespc As XNamespace = XNamespace.Get("")
        Dim getStatusElementName As XName = namespc.GetName("getstreaminfo")
        Dim statusAttributeName As XName = namespc.GetName("status")
        Dim errorElementName As XName = namespc.GetName("error")
        Dim codeElementName As XName = namespc.GetName("code")
        Dim descriptionElementName As XName = namespc.GetName("description")
        Dim streamInfoElementName As XName = namespc.GetName("streaminfo")
        Dim titleElementName As XName = namespc.GetName("title")
        Dim communityInfoElementName As XName = namespc.GetName("communityinfo")
        Dim stationNameElementName As XName = namespc.GetName("name")
        Dim iconUriElementName As XName = namespc.GetName("thumbnail")

        Try
            statusDocument = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            Throw New NicoVideoException(Nothing, ex)
        End Try
        ' Uses the same upper-cased comparison with "OK" as the other status replies; on failure
        ' the status, error code and error description go into the exception.
        If Not String.Equals( _
        statusDocument.Elements(getStatusElementName).AttributeValue(statusAttributeName).ToUpperInvariant(), "OK" _
        ) Then

            Dim errorElement As IEnumerable(Of XElement) = statusDocument _
            .Elements(getStatusElementName) _
            .Elements(errorElementName)
            Throw New NicoVideoException( _
            statusDocument.Elements(getStatusElementName).AttributeValue(statusAttributeName) _
            , errorElement.Elements(codeElementName).Value _
            , errorElement.Elements(descriptionElementName).Value _
            , Nothing)
        End If

        ' Fields are assigned one by one, so if the thumbnail text fails to form a Uri below, the
        ' title, description and station name already hold the new reply.
        Me._Title = statusDocument _
        .Elements(getStatusElementName) _
        .Elements(streamInfoElementName) _
        .Elements(titleElementName) _
        .Value
        ' The description name is reused here, but it is read under streaminfo, not under error.
        Me._Description = statusDocument _
        .Elements(getStatusElementName) _
        .Elements(streamInfoElementName) _
        .Elements(descriptionElementName) _
        .Value

        Me._StationName = statusDocument _
        .Elements(getStatusElementName) _
        .Elements(communityInfoElementName) _
        .Elements(stationNameElementName) _
        .Value
        ' New Uri throws for a relative or malformed thumbnail text, and that exception is not
        ' rewrapped.
        Me._StationIconUri = New Uri( _
        statusDocument _
        .Elements(getStatusElementName) _
        .Elements(communityInfoElementName) _
        .Elements(iconUriElementName) _
        .Value _
        )

    End Sub

#End Region ' Parse
    

End Class
