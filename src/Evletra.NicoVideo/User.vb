Imports System.Runtime.Serialization

''' <summary>
''' A user of the video site, such as a program's caster.
''' </summary>
<DataContract()>
Public Class User
    Inherits IdObject

    Public Sub New(ByVal id As Id)
        MyBase.New(id)
    End Sub

    <DataMember()>
    Public Property Name As String
    <DataMember()>
    Public Property IsPremium As Boolean

End Class
