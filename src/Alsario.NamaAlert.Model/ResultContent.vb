''' <summary>
''' Holds a content string, a date that starts as Nothing, and a WebException.
''' </summary>
Public Class ResultContent
    Public Property Content As String
    Public Property [Date] As Nullable(Of Date) = Nothing
    Public Property WebException As Net.WebException
End Class
