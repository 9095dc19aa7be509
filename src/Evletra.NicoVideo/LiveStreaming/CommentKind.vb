Namespace LiveStreaming

''' <summary>
''' コメントの種類を表す列挙体
''' </summary>
Public Enum CommentKind
    ''' <summary>
    ''' いずれでもない
    ''' </summary>
    None
    ''' <summary>
    ''' コメントサーバーの情報
    ''' </summary>
    Thread
    ''' <summary>
    ''' チャット
    ''' </summary>
    Chat
    ''' <summary>
    ''' チャットの結果
    ''' </summary>
    ChatResult
End Enum

End Namespace
