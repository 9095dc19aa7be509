' Holds one NG word entry: its source type, the source text, whether that text is a regular
' expression, whether it needs normalization, and the time it was registered. The constructor sets
' every value once, and read-only properties expose them.
Namespace LiveStreaming
Public Class NGWord

#Region "Fields"

    Private _SourceType As NGWordSourceType
    Private _Source As String
    Private _RegisteredUnixTime As Long
    Private _SourceIsRegEx As Boolean
    Private _SourceNeedNormalization As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property SourceType As NGWordSourceType
        Get
            Return Me._SourceType
        End Get
    End Property

    Public ReadOnly Property Source As String
        Get
            Return Me._Source
        End Get
    End Property

    Public ReadOnly Property RegisteredUnixTime As Long
        Get
            Return Me._RegisteredUnixTime
        End Get
    End Property

    Public ReadOnly Property SourceIsRegEx As Boolean
        Get
            Return Me._SourceIsRegEx
        End Get
    End Property

    Public ReadOnly Property SourceNeedNormalization As Boolean
        Get
            Return Me._SourceNeedNormalization
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Stores the arguments as given, with no validation: source may be Nothing or empty, and the
    ''' time may be any Long.
    ''' </summary>
    Public Sub New(ByVal sourceType As NGWordSourceType, ByVal source As String, ByVal sourceIsRegEx As Boolean, ByVal sourceNeedNormalization As Boolean, ByVal registeredUnixTime As Long)

        Me._SourceType = sourceType
        Me._Source = source
        Me._SourceIsRegEx = sourceIsRegEx
        Me._SourceNeedNormalization = sourceNeedNormalization
        Me._RegisteredUnixTime = registeredUnixTime

    End Sub

#End Region


End Class
End Namespace
