''' <summary>
''' ニコニコ動画で再生する動画の情報を表します。
''' </summary>
<Global.System.Runtime.Serialization.DataContract()> _
Public Class VideoInfo
    Inherits IdObject

    ''' <summary>
    ''' <see cref="VideoInfo"/>クラスの新しいインスタンスを初期化します。
    ''' </summary>
    ''' <param name="id">動画を識別する<see cref="Id"/>。</param>
    Public Sub New(ByVal id As Id)
        ' Only DataMember properties are serialized with this contract. VideoClient fills Title,
        ' Description, ThumbnailUri, Duration and the three counts, and never sets Uri.
        MyBase.New(id)
    End Sub

    ''' <summary>
    ''' <see cref="VideoInfo"/>クラスの新しいインスタンスを初期化します。
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' 動画の紹介文を取得または設定します。
    ''' </summary>
    ''' <value>文字列。</value>
    ''' <returns>文字列。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property Description As String

    ''' <summary>
    ''' 動画の題名を取得または設定します。 
    ''' </summary>
    ''' <value>文字列。</value>
    ''' <returns>文字列。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property Title As String

    ''' <summary>
    ''' 動画のサムネイルへのURIを取得または設定します。
    ''' </summary>
    ''' <value>URI。</value>
    ''' <returns>URI。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property ThumbnailUri As Uri

    ''' <summary>
    ''' 動画の長さを取得します。
    ''' </summary>
    ''' <value><see cref="TimeSpan"/>オブジェクト。</value>
    ''' <returns><see cref="TimeSpan"/>オブジェクト。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property Duration As TimeSpan

    ''' <summary>
    ''' ニコニコ動画にアクセスしてきた回数を取得します。
    ''' </summary>
    ''' <value>整数。</value>
    ''' <returns>整数。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property ViewCount As Integer

    ''' <summary>
    ''' この動画に対するコメントの数を取得します。
    ''' </summary>
    ''' <value>整数。</value>
    ''' <returns>整数。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property CommentCount As Integer

    ''' <summary>
    ''' この動画をマイリストへ登録した回数を取得します。
    ''' </summary>
    ''' <value>整数。</value>
    ''' <returns>整数。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property MyListCount As Integer

    ''' <summary>
    ''' 動画へのURIを取得または設定します。
    ''' </summary>
    ''' <value>URI。</value>
    ''' <returns>URI。</returns>
    <Global.System.Runtime.Serialization.DataMember()> _
    Public Property Uri As Uri


End Class
