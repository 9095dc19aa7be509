' Gives derived settings classes XML persistence by reflecting over their public properties.
' Serialize writes one child element for each writable value, String or Uri property, nests the
' output of Serialize for properties whose type derives from SerializableClass, and writes
' read-only ObservableCollection properties as lists of items. Deserialize walks the same
' properties and reads matching child elements back, creating nested objects and items through
' their parameterless constructors. Both methods depend on the same element names: property names
' for members and type names for items.
Imports System.Xml.Linq
Imports System.Reflection
Imports System.Linq

Public Class SerializableClass
	Inherits NotifyPropertyChangedBase

#Region "Serializing/Deserializing"
	''' <summary>
	''' The default name is the runtime type name, so a MailSettings instance yields
	''' &lt;MailSettings&gt;. Nested objects pass their property name instead, so the element
	''' matches what Deserialize looks up.
	''' </summary>
	Public Function Serialize(Optional ByVal name As String = "") As XElement
		If name = "" Then name = Me.GetType.Name
		Dim root As New XElement(name)
		Dim cxKids As XElement, serializedItem As XElement, valueElement As XElement, propertyElement As XElement
		Dim pi As PropertyInfo, obj
		For Each pi In Me.GetType.GetProperties
			' Only read-only ObservableCollection properties take this branch; on load, the
			' existing collection instance is filled. A read-only List such as
			' MailSettings.Encodings, or a read-only Boolean, fails both branches and is not
			' written.
			If ((Not pi.CanWrite) AndAlso pi.PropertyType.IsGenericType _
				AndAlso pi.PropertyType.FullName.StartsWith("System.Collections.ObjectModel.ObservableCollection")) Then
				cxKids = New XElement(pi.Name)
				For Each obj In CType(pi.GetValue(Me, Nothing), IList)
					'serializabble コレクションの処理
					If (obj.GetType.IsClass AndAlso obj.GetType IsNot GetType(String)) Then
						' The base chain is climbed until the next base is Object, and tp stops on
						' the type that derives directly from SerializableClass. For C inheriting
						' B inheriting SerializableClass, tp ends at B. Classes outside that
						' hierarchy run the whole chain and are left out.
						Dim isSerializable As Boolean = False, tp As Type = obj.GetType
'コレクションの中身が Serializable を継承しているか確認
'まず直接 Serializable を継承していることを確認
						Do Until (tp.BaseType Is GetType(Object))
'直接ベースが Seribizable なら
							If tp.BaseType Is GetType(SerializableClass) Then
								isSerializable = True
								Exit Do
							End If
							tp = tp.BaseType
						Loop
						If isSerializable Then
''serialize を呼び出しているはずの場所で その派生クラスへとキャスト
							serializedItem = tp.InvokeMember("Serialize", _
								 BindingFlags.InvokeMethod, _
								 Nothing, obj, New Object() {""})
							cxKids.Add(serializedItem)
						End If
					Else
						' Strings and value types become an element named after their runtime
						' type, such as <String>text</String>, which is the item name Deserialize
						' expects for a collection of String.
						valueElement = New XElement(obj.GetType().Name)
						valueElement.Add(obj)
						cxKids.Add(valueElement)
					End If
				Next
				root.Add(cxKids)
				'serializable である（depth は 1）プロパティの処理
			ElseIf pi.CanWrite Then
				If (Not pi.PropertyType.IsClass OrElse pi.PropertyType Is GetType(String)) Then
					propertyElement = New XElement(pi.Name)
					' XElement.Add turns the value into text: an enum writes its member name, and
					' a Nothing String adds no content, leaving an empty element.
					propertyElement.Add(pi.GetValue(Me, Nothing))
					root.Add(propertyElement)
				ElseIf pi.PropertyType Is GetType(Uri) Then
					propertyElement = New XElement(pi.Name)
					propertyElement.Add(pi.GetValue(Me, Nothing))
					root.Add(propertyElement)
				Else
					Dim isSerializable As Boolean = False, tp As Type = pi.PropertyType
					Do Until (tp.BaseType Is GetType(Object))
'直接ベースが Serializable なら
						If tp.BaseType Is GetType(SerializableClass) Then
							isSerializable = True
							Exit Do
						End If
						tp = tp.BaseType
					Loop
''serialize を呼び出しているはずの場所で その派生クラスへとキャスト
					If isSerializable Then
						' Passing the property name gives the nested root element that name
						' instead of its type name.
						cxKids = tp.InvokeMember("Serialize", _
							 BindingFlags.InvokeMethod, _
							 Nothing, pi.GetValue(Me, Nothing), New Object() {pi.Name})
						root.Add(cxKids)
					End If
				End If
			End If
		Next
		Return root
	End Function

	''' <summary>
	''' Only direct children of rootElement are read. Properties without a matching element keep
	''' their current value, such as a constructor default.
	''' </summary>
	Public Sub Deserialize(ByVal rootElement As XElement)
		Dim cxElements As IEnumerable(Of XElement), obj
		For Each pi As PropertyInfo In Me.GetType.GetProperties
			'serializabble コレクションの処理
			If ((Not pi.CanWrite) AndAlso pi.PropertyType.IsGenericType _
				AndAlso pi.PropertyType.FullName.StartsWith("System.Collections.ObjectModel.ObservableCollection")) Then
				' Items are appended to whatever the collection already holds; it is not cleared
				' first.
				Dim myList As IList = CType(pi.GetValue(Me, Nothing), IList)
				Dim elementType As Type = pi.PropertyType.GetGenericArguments().First
				Dim isSerializable As Boolean = False
				Dim tp As Type = elementType
				Do Until tp.BaseType Is GetType(Object)
					If tp.BaseType Is GetType(SerializableClass) Then
						isSerializable = True
						Exit Do
					End If
					tp = tp.BaseType
				Loop

				'目的のコレクションのノードを探す
				Dim name As String = pi.Name
				' The collection's element is the child named after the property, and the items
				' inside it are matched by the declared element type's name.
				Dim colElements As IEnumerable(Of XElement) = From el As XElement In rootElement.Elements Where el.Name = name
				If colElements.Count = 0 Then Continue For
				Dim valueName As String = elementType.Name

				cxElements = From el As XElement In colElements.First.Elements Where el.Name = valueName
				If (isSerializable) Then
					Dim itemDeserializable As XElement
					For Each itemDeserializable In cxElements
						' The element type needs a public parameterless constructor.
						Dim newItem = Activator.CreateInstance(elementType)
''Deserialize を呼び出しているはずの場所で その派生クラスへとキャスト
						elementType.InvokeMember("Deserialize", _
												 BindingFlags.InvokeMethod, _
												 Nothing, newItem, New Object() {itemDeserializable})
						myList.Add(newItem)
					Next
				Else
					Dim itemDirect As XElement
					For Each itemDirect In cxElements
						' Among element types outside SerializableClass, only String items are
						' restored; the others are passed over.
						If elementType Is GetType(String) Then
							myList.Add(itemDirect.Value)
						End If
					Next
				End If
			ElseIf pi.CanWrite Then
				'serializable である（depth は 1）プロパティの処理
				If (Not pi.PropertyType.IsClass OrElse pi.PropertyType Is GetType(String)) Then
					cxElements = From el As XElement In rootElement.Elements Where el.Name = pi.Name
					'要素一つだけならセット
					If (cxElements.Count = 1) Then
						obj = Nothing
						' cxElements.Value is the first element's text, converted for Boolean,
						' Date, String, Integer and Double.
						If pi.PropertyType Is GetType(Boolean) Then
							obj = CType(cxElements.Value, Boolean)
						ElseIf pi.PropertyType Is GetType(Date) Then
							obj = CType(cxElements.Value, Date)
						ElseIf pi.PropertyType Is GetType(String) Then
							obj = cxElements.Value
						ElseIf pi.PropertyType Is GetType(Int32) Then
							obj = CType(cxElements.Value, Integer)
						ElseIf pi.PropertyType Is GetType(Double) Then
							obj = CType(cxElements.Value, Double)
						End If
						pi.SetValue(Me, obj, BindingFlags.SetProperty, Nothing, Nothing, Globalization.CultureInfo.CurrentCulture)
					End If
				ElseIf pi.PropertyType Is GetType(Uri) Then
					cxElements = From el As XElement In rootElement.Elements Where el.Name = pi.Name
					'要素一つだけならセット
					If (cxElements.Count = 1) Then
						' An empty element leaves the Uri property as it was instead of
						' constructing a Uri from an empty string.
						If Not cxElements.Value = "" Then
							pi.SetValue(Me, New Uri(cxElements.Value), BindingFlags.SetProperty, Nothing, Nothing, Globalization.CultureInfo.CurrentCulture)
						End If
					End If
				Else
					cxElements = From el As XElement In rootElement.Elements Where el.Name = pi.Name
					If (cxElements.Count > 0) Then
						' A fresh instance replaces the current value, so the type needs a
						' parameterless constructor and a Deserialize method. Only the first
						' matching element is used.
						obj = Activator.CreateInstance(pi.PropertyType)
''Deserialize を呼び出しているはずの場所で その派生クラスへとキャスト
						pi.PropertyType.InvokeMember("Deserialize", _
												 BindingFlags.InvokeMethod, _
												 Nothing, obj, New Object() {cxElements.First})
						pi.SetValue(Me, obj, BindingFlags.SetProperty, Nothing, Nothing, Globalization.CultureInfo.CurrentCulture)
					End If
				End If
			End If
		Next
	End Sub
#End Region
End Class
