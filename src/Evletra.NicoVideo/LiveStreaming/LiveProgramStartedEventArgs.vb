' Carries the program reported by LiveProgramStarted and, when the lookup failed, the exception;
' the one-argument constructor leaves Error as Nothing. The program itself may be Nothing when
' parsing failed.
Namespace LiveStreaming
Public Class LiveProgramStartedEventArgs
    Inherits EventArgs

#Region "Fields"

    Private _LiveProgram As LiveProgram
    Private _Error As Exception

#End Region

#Region "Properties"

    Public ReadOnly Property LiveProgram As LiveProgram
        Get
            Return Me._LiveProgram
        End Get
    End Property

    Public ReadOnly Property [Error] As Exception
        Get
            Return Me._Error
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByVal program As LiveProgram)

        Me.New(program, Nothing)

    End Sub

    Public Sub New(ByVal program As LiveProgram, ByVal [error] As Exception)

        Me._LiveProgram = program
        Me._Error = [error]

    End Sub

#End Region


End Class
End Namespace
