Namespace NamaAlert.ViewModel.UISettings
    ''' <summary>
    ''' The search flags, kept as one Model.SearchOptions value; all start off.
    ''' </summary>
    Public Class SearchOptionsViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' The four Boolean properties below each map to one bit of this value, read with HasFlag
        ''' and written through SetOption, so this field is their only state.
        ''' </summary>
        Private _Options As Model.SearchOptions = Model.SearchOptions.None

        Public Property UseRegEx As Boolean
            Get
                ' HasFlag returns True only when every bit of UseRegEx is also set in _Options.
                Return _Options.HasFlag(Model.SearchOptions.UseRegEx)
            End Get
            Set(value As Boolean)
                SetOption(Model.SearchOptions.UseRegEx, value, "UseRegEx")
            End Set
        End Property

        Public Property IgnoreHalfwidth As Boolean
            Get
                Return _Options.HasFlag(Model.SearchOptions.IgnoreHalfwidth)
            End Get
            Set(value As Boolean)
                SetOption(Model.SearchOptions.IgnoreHalfwidth, value, "IgnoreHalfwidth")
            End Set
        End Property

        Public Property IgnoreKana As Boolean
            Get
                Return _Options.HasFlag(Model.SearchOptions.IgnoreKana)
            End Get
            Set(value As Boolean)
                SetOption(Model.SearchOptions.IgnoreKana, value, "IgnoreKana")
            End Set
        End Property

        Public Property IgnoreCase As Boolean
            Get
                Return _Options.HasFlag(Model.SearchOptions.IgnoreCase)
            End Get
            Set(value As Boolean)
                SetOption(Model.SearchOptions.IgnoreCase, value, "IgnoreCase")
            End Set
        End Property

        ''' <summary>
        ''' Or sets the flag's bits and And Not clears only those bits, leaving the rest; with
        ''' UseRegEx and IgnoreCase both set, clearing IgnoreCase leaves UseRegEx alone.
        ''' </summary>
        Private Sub SetOption(ByVal flag As Model.SearchOptions, ByVal value As Boolean, ByVal propertyName As String)
            If value Then
                _Options = _Options Or flag
            Else
                _Options = _Options And Not flag
            End If
            ' The change is announced even when the bit already had that value, so setting a
            ' property to its current value still raises PropertyChanged.
            OnPropertyChanged(propertyName)
        End Sub
    End Class
End Namespace
