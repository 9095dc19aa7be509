Imports System.Runtime.Serialization

''' <summary>
''' The station a program is broadcast on: a community (co…) or a channel (ch…). Its page
''' follows from the id's prefix.
''' </summary>
<DataContract()>
Public Class ChannelCommunity
    Inherits IdObject

    Private Const CommunityUrlFormat As String = "http://com.nicovideo.jp/community/{0}"
    Private Const ChannelUrlFormat As String = "http://ch.nicovideo.jp/channel/{0}"

    Public Sub New(ByVal id As Id)
        MyBase.New(id)
        Select Case id.Prefix
            Case "co"
                Uri = New Uri(String.Format(CommunityUrlFormat, id))
            Case "ch"
                Uri = New Uri(String.Format(ChannelUrlFormat, id))
        End Select
    End Sub

    <DataMember()>
    Public Property Name As String
    <DataMember()>
    Public Property IconUri As Uri
    <DataMember()>
    Public Property Uri As Uri

End Class
