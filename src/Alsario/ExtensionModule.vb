' Extension helpers used across the program. They turn a StringCollection into an array, apply
' proxy credentials from the settings, and normalise text for search. They also strip HTML from
' regex captures or strings, extract regex matches from text with line breaks removed, and
' DES-encrypt strings to Base64 and back. Encrypt and Decrypt derive key and IV the same way
' through ResizeBytesArray, so only text produced by Encrypt decrypts.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Collections.Specialized
Imports System.Text

Public Module ExtensionModule

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToArray( _
        ByVal collection As StringCollection _
        ) As String()
        ' An empty collection gives items(-1), a zero-length array, so CopyTo copies nothing.
        Dim items(collection.Count - 1) As String
        collection.CopyTo(items, 0)
        Return items
    End Function

    ''' <summary>
    ''' Gives the request's proxy, when it has one, the proxy user name and password of the
    ''' settings, where either is set.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SetProxyCredentials(ByVal request As Net.WebRequest)
        ' VB's <> treats a Nothing setting as empty, so unset values count as blank; when both are
        ' blank, the proxy's credentials are left untouched.
        If request.Proxy IsNot Nothing AndAlso (My.Settings.ProxyUserName <> "" OrElse My.Settings.ProxyPassword <> "") Then
            request.Proxy.Credentials = New Net.NetworkCredential(My.Settings.ProxyUserName, My.Settings.ProxyPassword)
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 検索しやすい文字列へ変換します.
    ''' </summary>
    ''' <param name="text">変換する文字列</param>
    ''' <returns>変換後の文字列</returns>
    ''' <remarks>
    ''' <para>検索しやすい文字列へ変換します.</para>
    ''' <para>・すべて大文字にします.</para>
    ''' <para>・全角半角を区別せず使用される英数字を半角にします.</para>
    ''' <para>・一部の結合文字について例外があります.完結結合文字(JIS X 0213面区 2-0, 2-3, 2-4, 2-5)は削除しません.</para>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToUpperAsciiAlphanumeric( _
        ByVal text As String _
        ) As String

        Dim strb As New StringBuilder
        Dim c As Char
        Dim idx As Integer

        ' Each character is looked up in the 62-character full-width table, and its index picks
        ' from the aligned half-width table, whose lowercase half is uppercase too: 'ｂ' at index
        ' 27 becomes 'B'. Anything else, including half-width letters, goes through
        ' ToUpperInvariant. Nothing text throws when the loop starts.
        For Each c In text
            '全角英数字
            idx = "ＡＢＣＤＥＦＧＨＩＪＫＬＭＮＯＰＱＲＳＴＵＶＷＸＹＺａｂｃｄｅｆｇｈｉｊｋｌｍｎｏｐｑｒｓｔｕｖｗｘｙｚ０１２３４５６７８９".IndexOf(c)
            If idx >= 0 Then
                strb.Append("ABCDEFGHIJKLMNOPQRSTUVWXYZABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"(idx))
            Else
                '半角文字または半角化された全角文字
                strb.Append(Char.ToUpperInvariant(c))

            End If
        Next

        Return strb.ToString

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function DecodeValue( _
        ByVal group As Group _
        ) As String
        ' Source line breaks are dropped, and only the exact '<br />' spelling becomes one; '<br>'
        ' or '<br/>' vanish with the other tags.
        Dim ret As String = group.Value.Replace(vbCrLf, "").Replace("<br />", vbCrLf)
        ' Tags are stripped before entity decoding, so "&lt;b&gt;" becomes literal "<b>" text.
        ' Singleline lets a tag span lines.
        ret = HttpUtility.HtmlDecode(Regex.Replace(ret, "<.*?>", "", RegexOptions.Singleline))
        ' Runs of breaks collapse to one, so 'a<br /><br />b' ends as 'a', CRLF, 'b'; then both
        ' ends are trimmed.
        Return (Regex.Replace(ret, "(\r\n)+", vbCrLf)).Trim
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function DecodeValue( _
        ByVal text As String _
        ) As String
        ' Same steps as the Group overload, applied to a plain string.
        text = text.Replace(vbCrLf, "").Replace("<br />", vbCrLf)
        text = HttpUtility.HtmlDecode(Regex.Replace(text, "<.*?>", "", RegexOptions.Singleline))
        Return Regex.Replace(text, "(\r\n)+", vbCrLf).Trim
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function MatchedText( _
        ByVal inputText As String, _
        ByVal pattern As String, _
        ByVal label As String _
        ) As String
        ' CR and LF are removed before matching, so patterns must not rely on line breaks. A
        ' failed match gives an empty string, not Nothing.
        Dim m As Match = Regex.Match((inputText.Replace(vbLf, "").Replace(vbCr, "").Trim), pattern, RegexOptions.Singleline)
        If m.Success Then
            Return m.Groups(label).Value
        End If
        Return ""
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function MatchedText( _
        ByVal inputText As String, _
        ByVal pattern As String _
        ) As String
        ' Returns the whole match, with the same line-break removal.
        Dim m As Match = Regex.Match((inputText.Replace(vbLf, "").Replace(vbCr, "").Trim), pattern, RegexOptions.Singleline)
        If m.Success Then
            Return m.Value
        End If
        Return ""
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 文字列を暗号化します
    ''' </summary>
    ''' <param name="str">暗号化する文字列</param>
    ''' <returns>暗号化された文字列</returns>
    ''' -----------------------------------------------------------------------------
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Encrypt(ByVal str As String) As String
        ' Nothing or empty returns empty without encrypting, and Decrypt maps empty back to empty.
        If str = "" Then
            Return ""
        End If

        'パスワードから共有キーと初期化ベクタを作成
        Dim password As String = "ENCRYPTION_PASSWORD"
        'バイト列に変換
        Dim bs As Byte() = System.Text.Encoding.UTF8.GetBytes(password)

        ' 文字列をByte型配列に変換する
        Dim strBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(str)

        ' DESCryptoServiceProvider オブジェクトの作成
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()

        'strPasswordから共有キーを作成する
        des.Key = ResizeBytesArray(bs, des.Key.Length)
        'strPasswordから初期化ベクタを作成する
        des.IV = ResizeBytesArray(bs, des.IV.Length)

        ' 暗号化/複合のためのインターフェイス作成
        Dim ct As System.Security.Cryptography.ICryptoTransform = des.CreateEncryptor()

        ' 暗号化したデータの出力用ストリーム
        Dim ms As New System.IO.MemoryStream()
        '書き込むためのCryptoStreamの作成
        Dim cs As New System.Security.Cryptography.CryptoStream(ms, ct, System.Security.Cryptography.CryptoStreamMode.Write)
        '書き込む
        cs.Write(strBytes, 0, strBytes.Length)
        '後始末
        cs.FlushFinalBlock()

        ' FlushFinalBlock has written the padded last block, so the output is a whole number of
        ' 8-byte blocks: a 5-byte input gives 8 bytes and 12 Base64 characters.
        Dim encBytes As Byte() = ms.ToArray()

        cs.Close()
        ms.Close()

        ' Byte型配列を文字列にして返す
        Return System.Convert.ToBase64String(encBytes)
    End Function 'Encrypt

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 暗号化された文字列を複号します
    ''' </summary>
    ''' <param name="str">暗号化された文字列</param>
    ''' <returns>複号された文字列</returns>
    ''' -----------------------------------------------------------------------------
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Decrypt(ByVal str As String) As String
        ' 空文字列の場合
        If str = "" Then
            Return ""
        End If

        ' DESCryptoServiceProvider オブジェクトの作成
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()

        'パスワードから共有キーと初期化ベクタを作成
        Dim password As String = "ENCRYPTION_PASSWORD"
        'バイト列に変換
        Dim bs As Byte() = System.Text.Encoding.UTF8.GetBytes(password)

        'strPasswordから共有キーを作成する
        des.Key = ResizeBytesArray(bs, des.Key.Length)
        'strPasswordから初期化ベクタを作成する
        des.IV = ResizeBytesArray(bs, des.IV.Length)

        ' Base64で文字列をByte型配列に変換
        Dim strBytes As Byte() = System.Convert.FromBase64String(str)

        ' 暗号化/複合のためのインターフェイス作成
        Dim ct As System.Security.Cryptography.ICryptoTransform = des.CreateDecryptor()

        ' 複号したデータの出力用ストリーム
        Dim ms As New System.IO.MemoryStream(strBytes)
        ' 読み込むためのCryptoStreamの作成
        Dim cs As New System.Security.Cryptography.CryptoStream(ms, ct, System.Security.Cryptography.CryptoStreamMode.Read)

        ' 複号を読み込む
        Dim sr As New System.IO.StreamReader(cs, System.Text.Encoding.UTF8)
        ' Bad Base64, or bytes not produced by Encrypt, raise exceptions from conversion or
        ' decryption that are not caught here.
        Dim decStr As String = sr.ReadToEnd()
        '後始末
        sr.Close()
        cs.Close()
        ms.Close()

        ' 複合した文字列を返す
        Return decStr
    End Function 'Decrypt

    ''' <summary>
    ''' Fits bytes to newSize: shorter input is copied and zero-padded, and longer input is folded
    ''' in by XOR, wrapping around the output.
    ''' </summary>
    Private Function ResizeBytesArray(ByVal bytes As Byte(), ByVal newSize As Integer) As Byte()
        '新しい配列を作成
        Dim newBytes As Byte() = New Byte(newSize - 1) {}
        If bytes.Length <= newSize Then
            '與えられたバイト型配列の方が小さい時
            For i As Integer = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next
        Else
            'newBytesの添字
            Dim j As Integer = 0
            'はみ出たbytesをnewBytesにXORする
            For i As Integer = 0 To bytes.Length - 1
                ' newBytes starts zeroed, so the first pass copies; with 10 input bytes and size
                ' 8, bytes 8 and 9 are XORed into slots 0 and 1.
                newBytes(j) = newBytes(j) Xor bytes(i)
                j += 1
                If j >= newBytes.Length Then
                    j = 0
                End If
            Next
        End If
        Return newBytes
    End Function 'ResizeBytearray
End Module
