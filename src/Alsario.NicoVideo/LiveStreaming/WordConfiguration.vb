' Keeps the NG word list of a live program. Fill() requests the configurengword reply for LiveId,
' and the private Fill parses it. An error element becomes a NicoVideoException, and each ngclient
' element becomes an NGWord appended to a private list. NGWords exposes that list read-only, while
' AddNGWord and RemoveNGWord change it in memory. ConvertNormalization is a separate text routine:
' it maps characters through shared lookup tables, upper-cases the rest, then joins katakana with
' a following sound mark.
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Collections.ObjectModel

Namespace LiveStreaming
Public Class WordConfiguration
    Inherits LiveClientBase
    Protected Const WordConfigurationUrlFormat As String = "http://watch.live.nicovideo.jp/api/configurengword?video={0}&mode=get"

    ''' <summary>
    ''' Fill never clears this list, so filling the same instance twice appends every entry again.
    ''' </summary>
    Private _NGWords As New List(Of NGWord)

    Public ReadOnly Property NGWords As ReadOnlyCollection(Of NGWord)
        Get
            ' Returns a new wrapper over the live list on each call; the wrapper cannot be edited
            ' but reflects later Add and Remove calls.
            Return New ReadOnlyCollection(Of NGWord)(_NGWords)
        End Get
    End Property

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

    Public Overloads Shared Function Parse(ByVal xmlDocumentText As String) As WordConfiguration
        Return New WordConfiguration(xmlDocumentText)
    End Function

    Public Sub Fill()
        Dim xmlDocumentText As String = GetContent(New Uri(String.Format(WordConfigurationUrlFormat, LiveId)))
        Me.Fill(xmlDocumentText)
    End Sub
    Private Sub Fill(ByVal xmlDocumentText As String)

        Dim namespc As XNamespace = XNamespace.Get("")
        Dim responseWordElementName As XName = namespc.GetName("response_ngword")
        Dim errorElementName As XName = namespc.GetName("error")
        Dim statusAttributeName As XName = namespc.GetName("status")
        Dim codeElementName As XName = namespc.GetName("code")
        Dim descriptionElementName As XName = namespc.GetName("description")

        Dim ngClientElementName As XName = namespc.GetName("ngclient")
        Dim ngWordTypeElementName As XName = namespc.GetName("type")
        Dim ngWordSourceElementName As XName = namespc.GetName("source")
        Dim isRegexAttributeName As XName = namespc.GetName("is_regex")
        Dim useCaseUnifyAttributeName As XName = namespc.GetName("use_case_unify")
        Dim registerTimeElementName As XName = namespc.GetName("register_time")

        Dim responseWordDocument As XDocument = Nothing
        Try
            responseWordDocument = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            Throw New NicoVideoException(Nothing, ex)
        End Try

        ' The reply counts as an error whenever the error element yields a value other than
        ' Nothing; no status attribute is checked for that decision.
        If responseWordDocument.Elements(responseWordElementName).Elements(errorElementName).Value IsNot Nothing Then
            Dim errorElement As IEnumerable(Of XElement) = responseWordDocument _
            .Elements(responseWordElementName) _
            .Elements(errorElementName)
            Throw New NicoVideoException( _
            responseWordDocument.Elements(responseWordElementName).AttributeValue(statusAttributeName) _
            , errorElement.Elements(codeElementName).Value _
            , errorElement.Elements(descriptionElementName).Value _
            , Nothing)
        End If

        For Each ngClient As XElement In responseWordDocument.Descendants(ngClientElementName)
            Dim ngWordType As NGWordSourceType
            ' Each entry is parsed inside its own Try, so any exception, such as a non-numeric
            ' register_time, drops only that entry and the loop moves on.
            Try
                ' The type text is matched case-sensitively; an unknown or missing type becomes
                ' NGWordSourceType.None instead of failing.
                Select Case ngClient.Elements(ngWordTypeElementName).Value
                    Case "command"
                        ngWordType = NGWordSourceType.Command
                    Case "id"
                        ngWordType = NGWordSourceType.Id
                    Case "word"
                        ngWordType = NGWordSourceType.Word
                    Case Else
                        ngWordType = NGWordSourceType.None
                End Select

                ' A missing source becomes an empty string. The two flags are true only for the
                ' exact lowercase attribute text "true". register_time must convert to a 64-bit
                ' integer.
                Dim parsedWord As New NGWord( _
                ngWordType _
                , If(ngClient.Elements(ngWordSourceElementName).Value, "") _
                , ngClient.AttributeValue(isRegexAttributeName) = "true" _
                , ngClient.AttributeValue(useCaseUnifyAttributeName) = "true" _
                , Convert.ToInt64(ngClient.Elements(registerTimeElementName).Value))
                _NGWords.Add(parsedWord)

            Catch ex As Exception
            End Try
        Next

    End Sub

#End Region ' Parse


    Public Sub AddNGWord(ByVal word As NGWord)
        If word Is Nothing Then _
        Throw New ArgumentNullException("word")
        _NGWords.Add(word)
    End Sub
    ''' <summary>
    ''' List.Remove uses the item's equality and removes only the first match; an absent word is
    ''' ignored.
    ''' </summary>
    Public Sub RemoveNGWord(ByVal word As NGWord)
        _NGWords.Remove(word)
    End Sub
    Public Sub ContainsNGWord(ByVal word As NGWord)

    End Sub

#Region " Normalization "

    Private Shared HalfwidthToFullwidthTable As Dictionary(Of Char, Char) = InitializeHalfwidthToFullwidthTable()
    Private Shared FullwidthToHalfwidthTable As New Dictionary(Of Char, Char)
    Private Shared FullwidthToUpperHalfwidthTable As New Dictionary(Of Char, Char)
    Private Shared HiraganaToKatakanaTable As New Dictionary(Of Char, Char)
    Private Shared VoicedSoundMarkKatakanaTable As New Dictionary(Of Char, Char)
    Private Shared SemiVoicedSoundMarkKatakanaTable As New Dictionary(Of Char, Char)

    ''' <summary>
    ''' Pairs consecutive code points from U+FF61 upward with the string's characters in order:
    ''' U+FF61 maps to the first character, U+FF62 to the second, and so on. The keys are
    ''' consecutive, so Add never meets a duplicate.
    ''' </summary>
    Private Shared Function InitializeHalfwidthToFullwidthTable() As Dictionary(Of Char, Char)
        'http://www.nicovideo.jp/js/watch.js
        Dim table As New Dictionary(Of Char, Char)
        Const startIndex As Integer = &HFF61
        Const halfSymbolsString As String = "。「」、・ヲァィゥェォャュョッーアイウエオカキクケコサシスセソタチツテトナニヌネノハヒフヘホマミムメモヤユヨラリルレロワン゛゜"
        For i As Integer = 0 To halfSymbolsString.Length - 1
            table.Add(ChrW(startIndex + i), halfSymbolsString(i))
        Next
        Return table
    End Function

    ''' ニコニコ実況での正規化。
    <CLSCompliant(False)>
    Public Function ConvertNormalization(ByVal text As String, ByVal [option] As NormalizationOption) As String
        ' Works in two passes: the first maps each character on its own, the second merges
        ' katakana with a following sound mark.
        If text Is Nothing Then _
        Throw New ArgumentNullException("text")

        Dim builder As New StringBuilder()
        ' Tables are tried in order and the first hit wins; a character found in none of them is
        ' upper-cased with the invariant culture, so "a" becomes "A".
        For Each character As Char In text
            If HalfwidthToFullwidthTable.ContainsKey(character) Then
                builder.Append(HalfwidthToFullwidthTable(character))
            ElseIf FullwidthToHalfwidthTable.ContainsKey(character) Then
                builder.Append(FullwidthToUpperHalfwidthTable(character))
            ElseIf HiraganaToKatakanaTable.ContainsKey(character) Then
                builder.Append(HiraganaToKatakanaTable(character))
            Else
                builder.Append(Char.ToUpperInvariant(character))
            End If
        Next
        text = builder.ToString()

        builder = New StringBuilder()
        ' Stops one short so text(i + 1) stays in range. The last character is appended after the
        ' loop, unless a pair at the end consumed it as its mark and so left i past it.
        Dim i As Integer
        For i = 0 To text.Length - 2
            Dim current As Char = text(i)
            Dim following As Char = text(i + 1)
            ' U+3099 and U+309B are the combining and spacing voiced sound marks; a table key
            ' followed by either is replaced by the table's value, and the mark is dropped.
            If VoicedSoundMarkKatakanaTable.ContainsKey(current) Then
                If following = ChrW(&H3099) OrElse following = ChrW(&H309B) Then
                    builder.Append(VoicedSoundMarkKatakanaTable(current))
                    ' This increment plus the loop's own step moves i past the mark.
                    i += 1
                    Continue For
                End If
            End If
            If SemiVoicedSoundMarkKatakanaTable.ContainsKey(current) Then
                If following = ChrW(&H309A) OrElse following = ChrW(&H309C) Then
                    builder.Append(SemiVoicedSoundMarkKatakanaTable(current))
                    i += 1
                    Continue For
                End If
            End If
            builder.Append(current)
        Next
        ' For "ab" the loop ends with i = 1 = Length - 1, so "b" is appended here. For a
        ' two-character pair matched at i = 0, i ends at 2 and nothing more is added. A single
        ' character is appended with i = 0. An empty text returns empty, because -1 never equals
        ' 0.
        If i = text.Length - 1 Then
            builder.Append(text(i))
        End If
        Return builder.ToString()
    End Function

#End Region ' Normalization


End Class
End Namespace
