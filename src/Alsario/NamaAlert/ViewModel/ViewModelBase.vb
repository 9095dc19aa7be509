Namespace NamaAlert.ViewModel
    ''' <summary>
    ''' Base of the view models; change notification comes from NotifyPropertyChangedBase.
    ''' </summary>
    Public MustInherit Class ViewModelBase
        Inherits NotifyPropertyChangedBase

        ''' <summary>
        ''' Writes the view model as an element of the given name; this base writes an empty one.
        ''' </summary>
        Public Overridable Function Serialize(name As String) As XElement
            Return New XElement(name)
        End Function

        ''' <summary>
        ''' Releases what a view model holds; this base holds nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub
    End Class
End Namespace
