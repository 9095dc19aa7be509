' Exposes a LINQ to SQL data context over seven mapped tables. It can be built from a connection
' string or an open connection, with an optional mapping source.
Imports System.Data.Linq.Mapping

Namespace NamaAlert
<Database(Name:="namaalert")> _
Public Class NamaAlertDatabase
    Inherits Global.System.Data.Linq.DataContext

    ''' <summary>
    ''' Shared by all instances made with the one-argument constructors, so the attribute mapping is
    ''' read from one source.
    ''' </summary>
    Private Shared mappingSource As MappingSource = New AttributeMappingSource()

    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
    End Sub

    ''' <summary>
    ''' Here the parameter shadows the shared field, so the caller's mapping source is used.
    ''' </summary>
    Public Sub New(ByVal connection As String, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
        MyBase.New(connection, mappingSource)
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As System.Data.Linq.Mapping.MappingSource)
        MyBase.New(connection, mappingSource)
    End Sub

    ''' <summary>
    ''' GetTable returns the context's table for the entity type; queries and inserts go through it.
    ''' </summary>
    Public ReadOnly Property Bind() As Global.System.Data.Linq.Table(Of Bind)
        Get
            Return Me.GetTable(Of Bind)()
        End Get
    End Property

    Public ReadOnly Property LiveInfo() As Global.System.Data.Linq.Table(Of LiveInfo)
        Get
            Return Me.GetTable(Of LiveInfo)()
        End Get
    End Property

    Public ReadOnly Property LivePrograms() As Global.System.Data.Linq.Table(Of LivePrograms)
        Get
            Return Me.GetTable(Of LivePrograms)()
        End Get
    End Property

    Public ReadOnly Property OtherSites() As Global.System.Data.Linq.Table(Of OtherSites)
        Get
            Return Me.GetTable(Of OtherSites)()
        End Get
    End Property

    Public ReadOnly Property Stations() As Global.System.Data.Linq.Table(Of Stations)
        Get
            Return Me.GetTable(Of Stations)()
        End Get
    End Property

    Public ReadOnly Property SystemInfo() As Global.System.Data.Linq.Table(Of SystemInfo)
        Get
            Return Me.GetTable(Of SystemInfo)()
        End Get
    End Property

    ''' <summary>
    ''' Each property calls GetTable on every access instead of caching a field.
    ''' </summary>
    Public ReadOnly Property Tags() As Global.System.Data.Linq.Table(Of Tags)
        Get
            Return Me.GetTable(Of Tags)()
        End Get
    End Property
End Class
End Namespace
