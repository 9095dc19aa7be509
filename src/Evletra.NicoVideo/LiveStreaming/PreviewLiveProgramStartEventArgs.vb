' Event data raised before a live program starts, carrying the program and any exception, both
' fixed at construction.
Namespace LiveStreaming
Public Class PreviewLiveProgramStartEventArgs
    Inherits EventArgs
    Private _LiveProgram As LiveProgram
    ''' <summary>
    ''' A public writable field that a handler can set, so the raising code can read it back after
    ''' the event.
    ''' </summary>
    Public Handled As Boolean
    Private _Error As Exception
    Public ReadOnly Property LiveProgram As LiveProgram
        Get
            Return _LiveProgram
        End Get
    End Property
    Public ReadOnly Property [Error] As Exception
        Get
            Return _Error
        End Get
    End Property
    Public Sub New(ByVal program As LiveProgram)
        Me.New(program, Nothing)
    End Sub
    Public Sub New(ByVal program As LiveProgram, ByVal [error] As Exception)
        _LiveProgram = program
        _Error = [error]
    End Sub

End Class
End Namespace
