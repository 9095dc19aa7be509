' Validates a live program's publish-status reply. Fill() builds the URL from LiveId, downloads it
' with GetContent and passes the text to the private Fill; the string constructor passes its text
' directly. That Fill throws NicoVideoException for malformed XML or a non-OK status but keeps
' nothing from the document, so finishing without an exception is the only result.
Imports System.Net
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports System.Xml.XPath
Namespace LiveStreaming
Public Class PublishStatus
    Inherits LiveClientBase
    ''' <summary>
    ''' {0} receives LiveId as the v query value.
    ''' </summary>
    Protected Const PublishStatusUrlFormat As String = "http://live.nicovideo.jp/api/getpublishstatus?v={0}"


#Region " Parse "

    Public Sub New(ByVal id As Id, ByVal cookie As Cookie)
        MyBase.New(id, cookie)
    End Sub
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
    ''' Passes the text straight to the constructor, which performs the null check.
    ''' </summary>
    Public Overloads Shared Function Parse(ByVal xmlDocumentText As String) As PublishStatus
        Return New PublishStatus(xmlDocumentText)
    End Function


    Public Sub Fill()
        Dim xmlDocumentText As String = GetContent(New Uri(String.Format(PublishStatusUrlFormat, LiveId)))
        Me.Fill(xmlDocumentText)
    End Sub
    Private Sub Fill(ByVal xmlDocumentText As String)

        Dim statusDocument As XDocument = Nothing
        Dim namespc As XNamespace = XNamespace.Get("")
        Dim getStatusElementName As XName = namespc.GetName("getpublishstatus")
        Dim statusAttributeName As XName = namespc.GetName("status")
        Dim errorElementName As XName = namespc.GetName("error")
        Dim codeElementName As XName = namespc.GetName("code")
        Dim descriptionElementName As XName = namespc.GetName("description")

        Try
            statusDocument = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            Throw New NicoVideoException(Nothing, ex)
        End Try
        ' The upper-cased status must equal "OK"; otherwise the raw status text, error code and
        ' error description are placed in the exception.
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

    End Sub

#End Region ' Parse
    

End Class
End Namespace
