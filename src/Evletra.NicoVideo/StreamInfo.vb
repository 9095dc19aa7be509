Imports System.Xml
Imports System.Xml.Linq
Imports System.Globalization

''' <summary>
''' Represents the live streaming information.
''' </summary>
''' <remarks>
''' http://live.nicovideo.jp/api/getstreaminfo/[Live Number]
''' </remarks>
Public Class StreamInfo
    Inherits IdClientBase
    ''' <summary>
    ''' The connection URL to download StreamInfo XML.
    ''' </summary>
    Protected Const StreamInfoUrlFormat As String = "http://live.nicovideo.jp/api/getstreaminfo/{0}"
    ''' <summary>
    ''' The live program title.
    ''' </summary>
    Public ReadOnly Property Title() As String
    ''' <summary>
    ''' The live program description.
    ''' </summary>
    Public ReadOnly Property Description() As String
    ''' <summary>
    ''' The community name that the live is broadcasted.
    ''' </summary>
    Public ReadOnly Property StationName() As String
    ''' <summary>
    ''' The community icon address.
    ''' </summary>
    Public ReadOnly Property StationIconUri() As Uri

    ''' <summary>
    ''' Initializes the <see cref="Evletra.NicoVideo.StreamInfo" /> instance.
    ''' </summary>
    Public Sub New(ByVal liveId As Id)
        MyBase.New(liveId)
        ' Constructing an instance performs a blocking network fetch and parse on the calling
        ' thread. If either fails, the constructor throws and no instance exists.
        Fill()
    End Sub

    ''' <summary>
    ''' Loads a <see cref="Evletra.NicoVideo.StreamInfo" /> instance.
    ''' </summary>
    ''' <param name="liveId">
    ''' The live Id ("lv..." or number).
    ''' </param>
    ''' <returns>
    ''' The <see cref="Evletra.NicoVideo.StreamInfo" /> instance.
    ''' </returns>
    ''' <exception cref="NicoVideoException">
    ''' The live program is unavailable.<br/>
    ''' Possibly the Id is wrong or not on public.
    ''' </exception>
    Public Shared Function Load(ByVal liveId As Id) As StreamInfo
        ' This is the same as calling the constructor, and the fetch runs synchronously.
        Return New StreamInfo(liveId)
    End Function

    ''' <summary>
    ''' Parses getstreaminfo XML document text and fills the properties.
    ''' </summary>
    ''' <exception cref="NicoVideoException">
    ''' Error occurred in nicovideo.
    ''' </exception>
    Private Sub Fill()
        ' Formatting with the invariant culture keeps the URL independent of the current
        ' thread's culture.
        Fill(GetContent(New Uri(String.Format(CultureInfo.InvariantCulture, StreamInfoUrlFormat, Id))))
    End Sub

    ''' <summary>
    ''' Parses getstreaminfo XML document text and fills the properties.
    ''' </summary>
    ''' <exception cref="NicoVideoException">
    ''' Error occurred in nicovideo.
    ''' </exception>
    Private Sub Fill(ByVal xmlDocumentText As String)
        Dim xmlDocument As XDocument = Nothing
        Try
            xmlDocument = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            ' Malformed XML is reported as a NicoVideoException that carries the parser
            ' exception.
            Throw New NicoVideoException(Nothing, ex)
        End Try

        ' ステータスが「OK」ではないとき例外をthrow
        If xmlDocument.<getstreaminfo>.@status.ToUpperInvariant <> "OK" Then
            ' The status check ignores case. Any other status carries the service's error code
            ' and description.
            Throw New NicoVideoException(xmlDocument.<getstreaminfo>.@status, _
                                         xmlDocument.<getstreaminfo>.<error>.<code>.Value, _
                                         xmlDocument.<getstreaminfo>.<error>.<description>.Value)
        End If

        '
        '  Title               streaminfo.title
        '  Description         streaminfo.description
        '  StationName         communityinfo.name
        '  StationIconUri      communityinfo.thumbnail
        '
        _Title = xmlDocument.<getstreaminfo>.<streaminfo>.<title>.Value
        ' Missing title, description or name elements leave those properties Nothing rather
        ' than failing.
        _Description = xmlDocument.<getstreaminfo>.<streaminfo>.<description>.Value
        _StationName = xmlDocument.<getstreaminfo>.<communityinfo>.<name>.Value
        ' A missing thumbnail element, or text that is not an absolute URI, throws here
        ' directly and is not wrapped in NicoVideoException.
        _StationIconUri = New Uri(xmlDocument.<getstreaminfo>.<communityinfo>.<thumbnail>.Value)
    End Sub
End Class
