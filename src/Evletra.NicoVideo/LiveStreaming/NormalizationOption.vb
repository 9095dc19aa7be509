Namespace LiveStreaming

''' <summary>
''' チャットの正規化オプションを表す値
''' </summary>
Public Enum NormalizationOption
    ''' <summary>
    ''' 正規化を実施しません
    ''' </summary>
    None

    ''' <summary>
    ''' Emulated mode から実行されたかのように正規化します
    ''' </summary>
    Emulated

    ''' <summary>
    ''' Strict mode から実行されたかのように正規化します
    ''' </summary>
    Strict
End Enum

End Namespace
