Namespace NamaAlert.Model
    ''' <summary>
    ''' Holds application folder and file locations; no setter checks or normalizes its value, and
    ''' every property starts as Nothing.
    ''' </summary>
    Public Class ApplicationPath

        ''' <summary>
        ''' Each backing field is read and written only by its own property, so a property always
        ''' returns exactly the last value assigned to it.
        ''' </summary>
        Private _ApplicationFolder As String
        Private _UserDataFolder As String
        Private _CacheFolder As String
        Private _DatabaseFileName As String

        Public Property ApplicationFolder() As String
            Get
                Return _ApplicationFolder
            End Get
            Set(ByVal value As String)
                _ApplicationFolder = value
            End Set
        End Property

        Public Property UserDataFolder() As String
            Get
                Return _UserDataFolder
            End Get
            Set(ByVal value As String)
                _UserDataFolder = value
            End Set
        End Property

        Public Property CacheFolder() As String
            Get
                Return _CacheFolder
            End Get
            Set(ByVal value As String)
                _CacheFolder = value
            End Set
        End Property

        ''' <summary>
        ''' The file name is kept apart from the folder properties, and this class never joins it to
        ''' any folder.
        ''' </summary>
        Public Property DatabaseFileName() As String
            Get
                Return _DatabaseFileName
            End Get
            Set(ByVal value As String)
                _DatabaseFileName = value
            End Set
        End Property

    End Class
End Namespace
