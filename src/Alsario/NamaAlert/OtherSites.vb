' Maps a LINQ to SQL row holding one optional Value text for a combination of station id, caster,
' a byte kind and a string id. Those four columns together form the primary key, so a row is
' identified only by the full combination, and none of them is generated by the database. The
' setters follow the same compare, notify, store, notify pattern as the other mapped rows.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

Namespace NamaAlert
<Table()> _
Public Class OtherSites
    Implements System.ComponentModel.INotifyPropertyChanging, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Reused for every changing notification, with no property name.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _StationId As String

    Private _Caster As String

    Private _Kind As Byte

    Private _Id As String

    Private _Value As String

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' First of four key columns; all four must be set before insert since none is generated.
    ''' </summary>
    <Column(Storage:="_StationId", DbType:="NVarChar(20) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
    Public Property StationId() As String
        Get
            Return Me._StationId
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._StationId, value) = false) Then
                Me.SendPropertyChanging
                Me._StationId = value
                Me.SendPropertyChanged("StationId")
            End If
        End Set
    End Property

    <Column(Storage:="_Caster", DbType:="NVarChar(20) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
    Public Property Caster() As String
        Get
            Return Me._Caster
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Caster, value) = false) Then
                Me.SendPropertyChanging
                Me._Caster = value
                Me.SendPropertyChanged("Caster")
            End If
        End Set
    End Property

    ''' <summary>
    ''' TinyInt maps to Byte, so Kind ranges from 0 to 255; changing it changes the key.
    ''' </summary>
    <Column(Storage:="_Kind", DbType:="TinyInt NOT NULL", IsPrimaryKey:=true)> _
    Public Property Kind() As Byte
        Get
            Return Me._Kind
        End Get
        Set(ByVal value As Byte)
            If (Me._Kind <> value) Then
                Me.SendPropertyChanging
                Me._Kind = value
                Me.SendPropertyChanged("Kind")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Part of the key despite its name; a string of up to 100 characters, unrelated to any
    ''' generated id.
    ''' </summary>
    <Column(Storage:="_Id", DbType:="NVarChar(100) NOT NULL", CanBeNull:=false, IsPrimaryKey:=true)> _
    Public Property Id() As String
        Get
            Return Me._Id
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Id, value) = false) Then
                Me.SendPropertyChanging
                Me._Id = value
                Me.SendPropertyChanged("Id")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only non-key column and the only one allowing Nothing; up to 256 characters.
    ''' </summary>
    <Column(Storage:="_Value", DbType:="NVarChar(256)")> _
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._Value, value) = false) Then
                Me.SendPropertyChanging
                Me._Value = value
                Me.SendPropertyChanged("Value")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Skipped when nobody is subscribed, so unobserved objects raise nothing.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanging()
        If ((Not (Me.PropertyChangingEvent) Is Nothing)  _
                    AndAlso true) Then
            RaiseEvent PropertyChanging(Me,  OtherSites.emptyChangingEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Passes the changed property's name so listeners can tell which column moved.
    ''' </summary>
    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As [String])
        If ((Not (Me.PropertyChangedEvent) Is Nothing) _
                    AndAlso true) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class
End Namespace
