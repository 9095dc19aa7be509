' Stores plugin settings as a name-to-value table and round-trips it through XML, with one child
' element per name. Each value keeps the type it was set with (String, Integer or Boolean). The
' typed getters read values back through CStr and TryParse, so a value loaded as text from XML and
' one set in memory parse the same way. Deserialize clears the table before loading, and Serialize
' writes elements in the table's key order.
Imports System.Xml.Linq

Namespace Extension
Public NotInheritable Class PluginSettings
	Implements IPluginSettings
	Implements Model.ISerializable

	''' <summary>
	''' Keys use the default ordinal comparer, so names are case-sensitive; each value's type
	''' depends on which setter wrote it.
	''' </summary>
	Private Table As New Dictionary(Of String, Object)

	Default Public Property Item(ByVal name As String) As String
		Get
			If Table.ContainsKey(name) Then
				' CStr turns a stored Integer or Boolean into text; for example, True becomes
				' "True".
				Return CStr(Table(name))
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal value As String)
			If Table.ContainsKey(name) Then
				Table(name) = value
			Else
				Table.Add(name, value)
			End If
		End Set
	End Property

	Public ReadOnly Property Names As IList(Of String) Implements IPluginSettings.Names
		Get
			' Returns a copy of the keys, so changing the table while looping over Names does not
			' break that loop.
			Return Table.Keys.ToArray()
		End Get
	End Property

	Public Function Contains(name As String) As Boolean Implements IPluginSettings.Contains
		Return Table.ContainsKey(name)
	End Function

	Public Sub SetInteger(name As String, value As Integer) Implements IPluginSettings.SetInteger
		If Table.ContainsKey(name) Then
			Table(name) = value
		Else
			Table.Add(name, value)
		End If
	End Sub

	Public Function GetInteger(name As String) As Integer? Implements IPluginSettings.GetInteger
		If Not Table.ContainsKey(name) Then Return Nothing
		Dim ret As Integer
		' Example: "42" read from XML parses to 42, while "abc" gives Nothing rather than an
		' exception.
		If Integer.TryParse(CStr(Table(name)), ret) Then
			Return ret
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns defaultValue both when the name is missing and when its value is not a valid
	''' integer.
	''' </summary>
	Public Function GetInteger(name As String, defaultValue As Integer) As Integer Implements IPluginSettings.GetInteger
		If Not Table.ContainsKey(name) Then Return defaultValue
		Dim ret As Integer
		If Integer.TryParse(CStr(Table(name)), ret) Then
			Return ret
		Else
			Return defaultValue
		End If
	End Function

	Public Sub SetString(name As String, value As String) Implements IPluginSettings.SetString
		If Table.ContainsKey(name) Then
			Table(name) = value
		Else
			Table.Add(name, value)
		End If
	End Sub

	Public Function GetString(name As String) As String Implements IPluginSettings.GetString
		If Not Table.ContainsKey(name) Then Return Nothing
		Return CStr(Table(name))
	End Function

	Public Function GetString(name As String, defaultValue As String) As String Implements IPluginSettings.GetString
		If Not Table.ContainsKey(name) Then Return defaultValue
		Return CStr(Table(name))
	End Function

	Public Function GetStringWithSimpleEncryption(name As String) As String Implements IPluginSettings.GetStringWithSimpleEncryption
	End Function

	Public Function GetStringWithSimpleEncryption(name As String, defaultValue As String) As String Implements IPluginSettings.GetStringWithSimpleEncryption
	End Function

	Public Sub SetStringWithSimpleEncryption(name As String, value As String) Implements IPluginSettings.SetStringWithSimpleEncryption
	End Sub

	Public Sub SetBoolean(name As String, value As Boolean) Implements IPluginSettings.SetBoolean
		If Table.ContainsKey(name) Then
			Table(name) = value
		Else
			Table.Add(name, value)
		End If
	End Sub

	Public Function GetBoolean(name As String) As Boolean? Implements IPluginSettings.GetBoolean
		If Not Table.ContainsKey(name) Then Return Nothing
		Dim ret As Boolean
		' Boolean.TryParse ignores case, so values survive an XML round trip as text; "1" or "yes"
		' gives Nothing.
		If Boolean.TryParse(CStr(Table(name)), ret) Then
			Return ret
		Else
			Return Nothing
		End If
	End Function

	Public Function GetBoolean(name As String, defaultValue As Boolean) As Boolean Implements IPluginSettings.GetBoolean
		If Not Table.ContainsKey(name) Then Return defaultValue
		Dim ret As Boolean
		If Boolean.TryParse(CStr(Table(name)), ret) Then
			Return ret
		Else
			Return defaultValue
		End If
	End Function

	Public Function Remove(name As String) As Boolean Implements IPluginSettings.Remove
		Return Table.Remove(name)
	End Function

	Public Sub Clear() Implements IPluginSettings.Clear
		Table.Clear()
	End Sub


	Public Sub Deserialize(rootElement as XElement) Implements Model.ISerializable.Deserialize
		' Clearing first makes the table mirror the XML, so names that are not in it are dropped.
		Clear()
		For Each e In rootElement.Elements()
			' Every value loaded here is a string, and a repeated element name keeps its last
			' value.
			Me(e.Name.LocalName) = e.Value
		Next
	End Sub

	Public Function Serialize() As XElement Implements Model.ISerializable.Serialize
		Return Serialize(Me.GetType().Name)
	End Function

	''' <summary>
	''' The root name and every key must be valid XML names, or XElement throws.
	''' </summary>
	Public Function Serialize(name as String) As XElement Implements Model.ISerializable.Serialize
		Dim ret As New XElement(name)
		For Each name In Names
			' Me(name) applies CStr, so the XML holds the text form of Integer and Boolean values.
			ret.Add(New XElement(name, Me(name)))
		Next
		Return ret
	End Function
End Class
End Namespace
