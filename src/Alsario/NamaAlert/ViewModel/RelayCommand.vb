Namespace NamaAlert.ViewModel
    ''' <summary>
    ''' A command that runs the given action; without a predicate it can always execute.
    ''' </summary>
    Public Class RelayCommand
        Implements System.Windows.Input.ICommand

        ''' <summary>
        ''' Both delegates are fixed at construction, and the command keeps no other state, so
        ''' CanExecute and Execute depend only on them and on the parameter.
        ''' </summary>
        Private ReadOnly _Execute As Action(Of Object)
        Private ReadOnly _CanExecute As Predicate(Of Object)

        Public Sub New(ByVal execute As Action(Of Object))
            ' Chains to the two-argument constructor with a Nothing predicate.
            Me.New(execute, Nothing)
        End Sub

        Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
            Me._Execute = execute
            Me._CanExecute = canExecute
        End Sub

        ''' <summary>
        ''' Raised whenever WPF asks the commands again, e.g. after input or a focus change.
        ''' </summary>
        Public Custom Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
            AddHandler(ByVal value As EventHandler)
                ' Handlers go straight to CommandManager.RequerySuggested and the RaiseEvent block
                ' is empty, so this class never raises the event itself.
                AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(ByVal value As EventHandler)
                RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            End RaiseEvent
        End Event

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            ' OrElse short-circuits, so the predicate runs only when one was given, and its result
            ' is returned unchanged.
            Return Me._CanExecute Is Nothing OrElse Me._CanExecute(parameter)
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' Execute does not check CanExecute, so a direct caller can run the action even while
            ' CanExecute would return False.
            Me._Execute(parameter)
        End Sub
    End Class
End Namespace
