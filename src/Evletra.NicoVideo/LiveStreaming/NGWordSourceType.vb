Namespace LiveStreaming

''' <summary>
''' NG ワードのマッチングの種類
''' </summary>
Public Enum NGWordSourceType

    ''' <summary>
    ''' This is the zero value, so an unassigned NGWordSourceType reads as None.
    ''' </summary>
    None

    ''' <summary>
    ''' コマンドにマッチ
    ''' </summary>
    Command

    ''' <summary>
    ''' 投稿者 ID にマッチ
    ''' </summary>
    Id

    ''' <summary>
    ''' コメント本文にマッチ
    ''' </summary>
    Word

End Enum


End Namespace
