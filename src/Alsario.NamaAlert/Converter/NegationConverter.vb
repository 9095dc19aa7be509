' Binding converter that inverts a Boolean in both directions, so it also works on TwoWay
' bindings.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Globalization

Namespace Converter
Public Class NegationConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Negating twice restores the original value, which is why ConvertBack can reuse the same
		' expression.
		Return Not CBool(value)
	End Function

	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Return Not CBool(value)
	End Function

End Class
End Namespace
