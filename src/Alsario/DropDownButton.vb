' A toggle button that opens a context menu below itself when clicked. Its IsChecked is bound to
' its own DropDown.IsOpen, so the button shows as pressed exactly while the menu is open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

#Region "Button with DropDownMenu"

Public Class DropDownButton
    Inherits ToggleButton

    Public Sub New()
        Dim myBinding As New Data.Binding("DropDown.IsOpen")
        myBinding.Source = Me
        MyBase.SetBinding(IsCheckedProperty, myBinding)
    End Sub

    Public Shared ReadOnly DropDownProperty As DependencyProperty = DependencyProperty.Register("DropDown", GetType(System.Windows.Controls.ContextMenu), GetType(DropDownButton), New UIPropertyMetadata())

    Public Property DropDown() As System.Windows.Controls.ContextMenu
        Get
            Return CType(GetValue(DropDownProperty), System.Windows.Controls.ContextMenu)
        End Get
        Set(ByVal value As System.Windows.Controls.ContextMenu)
            SetValue(DropDownProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Base OnClick is not called, so no Click event is raised and the click does not toggle
    ''' IsChecked; the binding updates it when IsOpen changes. With no DropDown set, a click does
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub OnClick()
        If DropDown IsNot Nothing Then
            DropDown.PlacementTarget = Me
            DropDown.Placement = PlacementMode.Bottom
            DropDown.IsOpen = True
        End If
    End Sub


End Class

#End Region
