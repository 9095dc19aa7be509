' A settings dialog in which choosing an item in the page list navigates the frame to that page.
' Each page that is shown gets its DataContext from the window's MainWindowViewModel: plugin pages
' get PluginsViewSource and all other pages get UISettings. A page starts a binding-group edit the
' first time it is shown. OK commits those edits and returns True, and Cancel discards them and
' returns False. Pages that were never opened are never edited, so OK and Cancel leave them alone.
Imports System.Windows.Controls
Imports System.Windows.Navigation

Namespace NamaAlert
'設定ウィンドウ
Public Class OptionsWindow

  ''' <summary>
  ''' The designer file declares PageList and ContentFrame, so the markup names neither; they are
  ''' taken from the window's panel here.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    ' The list must be the panel's second child and the frame its third, or these casts fail.
    Dim panel As DockPanel = CType(Me.Content, DockPanel)
    Me.PageList = CType(panel.Children(1), ListView)
    Me.ContentFrame = CType(panel.Children(2), Frame)
  End Sub

  ''' <summary>
  ''' Each item's Tag is the address of its page.
  ''' </summary>
  Private Sub PageList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PageList.SelectionChanged
    Me.ContentFrame.Navigate(New Uri(CStr(Me.PageList.SelectedValue), UriKind.Relative))
  End Sub

  Private Sub ContentFrame_Navigated(sender As Object, e As NavigationEventArgs) Handles _
        ContentFrame.Navigated

    ' The window's DataContext must already be a MainWindowViewModel when the first page is shown.
    Dim p As Page = CType(CType(sender, Frame).Content, Page)
    If TypeOf p Is PluginPage Then
      p.DataContext = CType(Me.DataContext, ViewModel.MainWindowViewModel).PluginsViewSource
    Else
      p.DataContext = CType(Me.DataContext, ViewModel.MainWindowViewModel).UISettings
    End If

    ' A page's edit starts only once, so leaving a page and coming back keeps its pending values.
    If Not Pages.Contains(p) Then
      Pages.Add(p)
      p.BindingGroup.BeginEdit()
    End If
  End Sub

  Private Pages As New List(Of Page)

  Private Sub OkButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    ' The edits are committed before DialogResult is set, so the caller sees the saved values.
    For Each page As Page In Pages
      page.BindingGroup.CommitEdit()
    Next

    Me.DialogResult = True
    Me.Close()
  End Sub

  Private Sub Cancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    For Each page As Page In Pages
      page.BindingGroup.CancelEdit()
    Next

    Me.DialogResult = False
    Me.Close()
  End Sub

  Private Sub OptionsWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Me.MoveToCenter()
  End Sub
End Class
End Namespace
