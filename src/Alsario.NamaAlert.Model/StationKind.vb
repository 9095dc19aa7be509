''' <summary>
''' StationModel.Kind picks a member from the Id prefix.
''' </summary>
Public Enum StationKind
    None

    ''' <summary>
    ''' コミュニティ
    ''' </summary>
    ''' <remarks>IDがco</remarks>
    Community

    ''' <summary>
    ''' 公式放送
    ''' </summary>
    ''' <remarks>IDがch</remarks>
    Channel
End Enum
