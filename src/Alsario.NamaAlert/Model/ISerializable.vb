' Lets a model object write itself to an XElement, optionally under a given element name, and
' reload its state from one.
Imports System
Imports System.Xml.Linq

Namespace Model
	Public Interface ISerializable
		Function Serialize() As XElement
		Function Serialize(ByVal name As String) As XElement
		Sub Deserialize(ByVal rootElement As XElement)
	End Interface
End Namespace
