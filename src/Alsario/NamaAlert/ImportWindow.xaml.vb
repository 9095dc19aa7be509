' Dialog that lists ImportedStation rows through its view model for the user to tick. OK or Cancel
' sets DialogResult and closes the window. ResultStations then copies the ticked rows into
' Model.Station objects.
Namespace NamaAlert
Public Class ImportWindow

    ''' <summary>
    ''' Each read builds a new list of new Station objects holding only Id and Name of the selected
    ''' rows, so changing the result leaves the grid rows untouched.
    ''' </summary>
    Public ReadOnly Property ResultStations As IList(Of Model.Station)
        Get

            Dim results = New List(Of Model.Station)

            ' Rows are copied in collection order; with none ticked, the result is an empty list,
            ' not Nothing.
            For Each s In Me.ViewModel.ImportedStations
                If s.IsSelected Then results.Add(New Model.Station With {.Id = s.Id, .Name = s.Name})
            Next

            Return results
        End Get
    End Property

    ''' <summary>
    ''' Assigned only here, so the DataContext set in the constructor and ResultStations read the
    ''' same collection.
    ''' </summary>
    Private ViewModel As New ImportWindowViewModel

    Public Sub New()

        ' この呼び出しは、 Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.DataContext = ViewModel

    End Sub

    'WindowのShown()と同等
    Private Sub ImportWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'メインフォームの中央に配置する
        Me.MoveToCenter()
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' WPF accepts DialogResult only on a window opened with ShowDialog and throws
        ' InvalidOperationException otherwise; True tells the caller to read ResultStations.
        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Each setter passes its own property name to OnPropertyChanged, so that string must change
    ''' with any rename.
    ''' </summary>
    Private Class ImportedStation
        Inherits Global.Alsario.NamaAlert.ViewModel.ViewModelBase

        Private _IsSelected As Boolean
        Private _Id As String
        Private _Name As String

        Public Property IsSelected() As Boolean
            Get
                Return _IsSelected
            End Get
            Set(ByVal value As Boolean)
                _IsSelected = value
                OnPropertyChanged("IsSelected")
            End Set
        End Property

        Public Property Id() As String
            Get
                Return _Id
            End Get
            Set(ByVal value As String)
                _Id = value
                OnPropertyChanged("Id")
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
                OnPropertyChanged("Name")
            End Set
        End Property

    End Class

    Private Class ImportWindowViewModel
        Inherits Global.Alsario.NamaAlert.ViewModel.ViewModelBase

        ''' <summary>
        ''' The property exposing this collection is read-only, so bindings keep one collection
        ''' object whose adds and removes they observe.
        ''' </summary>
        Private _ImportedStations As New System.Collections.ObjectModel.ObservableCollection(Of ImportedStation)

        Public ReadOnly Property ImportedStations() As System.Collections.ObjectModel.ObservableCollection(Of ImportedStation)
            Get
                Return _ImportedStations
            End Get
        End Property

    End Class

End Class
End Namespace
