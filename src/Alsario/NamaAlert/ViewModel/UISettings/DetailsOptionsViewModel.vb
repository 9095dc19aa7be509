Namespace NamaAlert.ViewModel.UISettings
    ''' <summary>
    ''' Whether the station archive (community level and member count) is downloaded at start.
    ''' </summary>
    Public Class DetailsOptionsViewModel
        Inherits ViewModelBase

        Public Property EnableCommunityLevelAndMemberCountDownload As Boolean
            Get
                Return _EnableCommunityLevelAndMemberCountDownload
            End Get
            Set(value As Boolean)
                _EnableCommunityLevelAndMemberCountDownload = value
                OnPropertyChanged("EnableCommunityLevelAndMemberCountDownload")
            End Set
        End Property
        Private _EnableCommunityLevelAndMemberCountDownload As Boolean
    End Class
End Namespace
