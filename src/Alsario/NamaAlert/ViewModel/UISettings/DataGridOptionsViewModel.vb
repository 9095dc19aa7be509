Imports Alsario.NamaAlert.Grouping

Namespace NamaAlert.ViewModel.UISettings
    ''' <summary>
    ''' The program grid's grouping, stored column layout, shown columns and filters. Every column
    ''' starts shown and no filter is set. Each FilterBy flag hides the rows it names.
    ''' </summary>
    Public Class DataGridOptionsViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' MainWindow.SetGroup clears grouping only when Group is None and all three flags below
        ''' are False; otherwise it passes all four values to one ProgramGroupDescription.
        ''' </summary>
        Public Property Group As ProgramGroup = ProgramGroup.None
        Public Property GroupByAlertedProgram As Boolean
        Public Property GroupByAlertTarget As Boolean
        Public Property GroupByOffair As Boolean

        ''' <summary>
        ''' One comma-separated entry per column, in the grid's column order; never Nothing.
        ''' </summary>
        Public Property SerializedWidths As String = ""
        ''' <summary>
        ''' Same format as SerializedWidths, holding integer VisiblePosition values;
        ''' InitializeColumns applies entry i to column i, and an entry that does not parse leaves
        ''' that column as set in XAML.
        ''' </summary>
        Public Property SerializedVisiblePositions As String = ""

        ''' <summary>
        ''' These are plain auto-properties that raise no PropertyChanged, so a change made in code
        ''' does not reach bindings; MainWindow rereads the Visible flags itself in
        ''' ShowOrHideColumns.
        ''' </summary>
        Public Property IconVisible As Boolean = True
        Public Property TitleVisible As Boolean = True
        Public Property StationNameVisible As Boolean = True
        Public Property CasterVisible As Boolean = True
        Public Property StartDateTimeVisible As Boolean = True
        Public Property VisitorCountVisible As Boolean = True
        Public Property CommentCountVisible As Boolean = True
        Public Property OfficialTagVisible As Boolean = True
        Public Property ShortContentVisible As Boolean = True
        Public Property RatingVisible As Boolean = True
        Public Property AlertMannersVisible As Boolean = True
        Public Property StationLevelVisible As Boolean = True
        Public Property StationMemberCountVisible As Boolean = True
        Public Property StationUpdateDateTimeVisible As Boolean = True

        Public Property FilterByStar0 As Boolean
        Public Property FilterByStar1 As Boolean
        Public Property FilterByStar2 As Boolean
        Public Property FilterByStar3 As Boolean
        Public Property FilterByStar4 As Boolean
        Public Property FilterByStar5 As Boolean
        Public Property FilterByChannel As Boolean
        Public Property FilterByCommunity As Boolean
        Public Property FilterByMemberOnly As Boolean
        Public Property FilterByFace As Boolean
        Public Property FilterByReserved As Boolean
        Public Property FilterByAlertTarget As Boolean
        ''' <summary>
        ''' FilterByOnAir and FilterByOffAir are separate flags, so both can be True at the same
        ''' time.
        ''' </summary>
        Public Property FilterByOnAir As Boolean
        Public Property FilterByOffAir As Boolean
    End Class
End Namespace
