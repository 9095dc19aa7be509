' Extends User with live-room details held in an internal mutable builder. Code in the same
' assembly, such as the PlayerStatus parsing, writes Builder's properties. Each public read-only
' property returns the current builder value, so later writes show through it.
Namespace LiveStreaming
Public NotInheritable Class PlayerStatusUser
    Inherits User

    ''' <summary>
    ''' Wraps the number in an Id whose first argument is Nothing.
    ''' </summary>
    Public Sub New(ByVal idNumber As Integer)
        MyBase.New(New Id(Nothing, idNumber))
    End Sub
    Public Sub New(ByVal id As Id)
        MyBase.New(id)
    End Sub

    Friend Sub New()
        MyBase.New()
    End Sub
    Friend NotInheritable Class InternalBuilder
        Public Property RoomLabel As String
        Public Property RoomSeatNo As Integer
        Public Property Age As Integer
        Public Property Sex As Integer
        Public Property PrefectureId As Integer
        Public Property NickName As String
        Public Property IsPremium As Boolean
        Public Property Joined As Boolean

    End Class
    ''' <summary>
    ''' One builder is created with each instance; until written, numbers read 0, flags read False
    ''' and strings read Nothing.
    ''' </summary>
    Friend Builder As New InternalBuilder

    Public ReadOnly Property RoomLabel As String
        Get
            Return Me.Builder.RoomLabel
        End Get
    End Property
    Public ReadOnly Property RoomSeatNo As Integer
        Get
            Return Me.Builder.RoomSeatNo
        End Get
    End Property

    Public ReadOnly Property Age As Integer
        Get
            Return Me.Builder.Age
        End Get
    End Property
    Public ReadOnly Property Sex As Integer
        Get
            Return Me.Builder.Sex
        End Get
    End Property
    Public ReadOnly Property PrefectureId As Integer
        Get
            Return Me.Builder.PrefectureId
        End Get
    End Property
    Public ReadOnly Property IsPremium As Boolean
        Get
            Return Me.Builder.IsPremium
        End Get
    End Property
    Public ReadOnly Property Joined As Boolean
        Get
            Return Me.Builder.Joined
        End Get
    End Property

End Class
End Namespace
