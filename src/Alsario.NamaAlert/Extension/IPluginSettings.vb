' Describes a named store of plugin settings holding strings, integers and booleans, with presence
' checks, single removal and full clearing.
Imports System
Imports System.Collections.Generic

Namespace Extension
    Public Interface IPluginSettings
        ReadOnly Property Names() As IList(Of String)
        Sub SetString(ByVal name As String, ByVal value As String)
        Function GetString(ByVal name As String) As String
        ''' <summary>
        ''' The overloads that take a default give callers a plain value. Those without one return
        ''' String, or a Nullable for integers and booleans.
        ''' </summary>
        Function GetString(ByVal name As String, ByVal defaultValue As String) As String
        ''' <summary>
        ''' Pairs with GetStringWithSimpleEncryption as the matching write and read for values kept
        ''' under that encoding.
        ''' </summary>
        Sub SetStringWithSimpleEncryption(ByVal name As String, ByVal value As String)
        Function GetStringWithSimpleEncryption(ByVal name As String) As String
        Function GetStringWithSimpleEncryption(ByVal name As String, ByVal defaultValue As String) As String
        Sub SetInteger(ByVal name As String, ByVal value As Integer)
        ''' <summary>
        ''' A Nullable result lets a caller tell an absent integer from a stored zero.
        ''' </summary>
        Function GetInteger(ByVal name As String) As Nullable(Of Integer)
        Function GetInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        Sub SetBoolean(ByVal name As String, ByVal value As Boolean)
        Function GetBoolean(ByVal name As String) As Nullable(Of Boolean)
        Function GetBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Function Contains(ByVal name As String) As Boolean
        Function Remove(ByVal name As String) As Boolean
        Sub Clear()
    End Interface
End Namespace
