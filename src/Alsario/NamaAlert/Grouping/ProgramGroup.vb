Namespace NamaAlert.Grouping
    ''' <summary>
    ''' What ProgramGroupDescription groups the programs by.
    ''' </summary>
    Public Enum ProgramGroup
        None
        Station
        Face
        MemberOnly
        OfficialTag
        Rating
    End Enum
End Namespace
