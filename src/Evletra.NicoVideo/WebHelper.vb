Imports System.Net

''' <summary>
''' Webを扱う操作を提供します。
''' </summary>
Public NotInheritable Class WebHelper

    ''' <summary>
    ''' HTML エンコードされた文字列を変換します。
    ''' </summary>
    ''' <param name="value">デコードする HTML 文字列。</param>
    ''' <returns>デコードされた文字列。</returns>
    Public Shared Function HtmlDecode(ByVal value As String) As String
        ' Delegates directly to WebUtility in System.Net.
        Return WebUtility.HtmlDecode(value)
    End Function

    ''' <summary>
    ''' HTML 文字を変換可能な HTML 表現にエンコードします。
    ''' </summary>
    ''' <param name="value">エンコードする文字列。</param>
    ''' <returns>エンコードされた値。</returns>
    Public Shared Function HtmlEncode(ByVal value As String) As String
        ' Delegates directly to WebUtility in System.Net, with no extra handling here.
        Return WebUtility.HtmlEncode(value)
    End Function

End Class
