' WPF binding converter that inverts visibility, showing an element when the bound value is False
' and collapsing it when it is True.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Globalization

Namespace Converter
Public Class BooleanToVisibilityNegationConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Collapsed, not Hidden, so a True value also frees the element's layout space; CBool also
		' accepts strings such as "True".
		Return If(Not CBool(value), Visibility.Visible, Visibility.Collapsed)
	End Function

	Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		' A TwoWay binding that uses this converter fails when it writes back.
		Throw New NotSupportedException()
	End Function

End Class
End Namespace
