Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions

''' <summary>
''' An id of the video site: a prefix (lv, co, ch, …, or empty for a user) and its number.
''' ToString gives the whole id, so String.Format puts it into URLs as the site writes it.
''' </summary>
<DataContract()>
Public Class Id

    <DataMember()>
    Private _Prefix As String
    <DataMember()>
    Private _Number As Long

    ''' <summary>
    ''' Reads ids such as "lv123", "co1", "ch1" or plain user digits such as "123".
    ''' </summary>
    Public Sub New(ByVal text As String)
        Dim match As Match = Regex.Match(text, "^([A-Za-z]*)(\d+)$")
        If Not match.Success Then
            Throw New FormatException(text)
        End If
        _Prefix = match.Groups(1).Value
        _Number = Long.Parse(match.Groups(2).Value)
    End Sub

    Public Sub New(ByVal prefix As String, ByVal number As Long)
        _Prefix = If(prefix, "")
        _Number = number
    End Sub

    Public ReadOnly Property Prefix As String
        Get
            Return _Prefix
        End Get
    End Property

    Public ReadOnly Property Number As Long
        Get
            Return _Number
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _Prefix & _Number.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
