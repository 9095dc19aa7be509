Namespace LiveStreaming

''' <summary>
''' チャットの種類を示す値を表現します
''' </summary>
Public Enum ChatSource
    ''' <summary>
    ''' 一般です
    ''' </summary>
    General = 0
    ''' <summary>
    ''' プレミアム会員の放送主です
    ''' </summary>
    Premium = 1

    ''' <summary>
    ''' アラートです
    ''' </summary>
    Alert = 2

    ''' <summary>
    ''' 放送者本人です
    ''' </summary>
    Broadcaster = 3

    ''' <summary>
    ''' 運営です
    ''' </summary>
    [Operator] = 6
End Enum


End Namespace
