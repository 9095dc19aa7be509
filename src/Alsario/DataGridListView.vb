' A DataGrid set up to look like a list view, with column headers only, whole-row selection and no
' grid lines. It also saves and restores its column layout as XML. Serialize writes one Column
' element per column, in Columns order, holding width, display position, visibility and sort
' direction. Deserialize reads that same shape back onto the current columns by position, so the
' columns must be defined in the same order when restoring as when saving.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq

Public Class DataGridListView
    Inherits DataGrid

    Public Sub New()
        AutoGenerateColumns = False
        GridLinesVisibility = DataGridGridLinesVisibility.None
        HeadersVisibility = DataGridHeadersVisibility.Column
        SelectionUnit = DataGridSelectionUnit.FullRow
        CanUserResizeRows = False
        RowHeaderWidth = 0
        VerticalContentAlignment = System.Windows.VerticalAlignment.Center
    End Sub

    Public Function Serialize() As XElement
        Dim ns As XNamespace = XNamespace.Get("")
        Dim nsColumn = ns.GetName("Column")
        Dim nsWidth = ns.GetName("Width")
        Dim nsDisplayIndex = ns.GetName("DisplayIndex")
        Dim nsVisibility = ns.GetName("Visibility")
        Dim nsSortDirection = ns.GetName("SortDirection")

        ' The root element takes the control's Name as its XML name.
        Dim topElement = New XElement(Name)
        Dim columnsElement = New XElement("Columns")

        For Each column In Columns
            Dim columnElement = New XElement(nsColumn)

            Dim widthElement = New XElement(nsWidth)
            ' Stores the DataGridLength in its text form, which Deserialize parses back with
            ' DataGridLengthConverter.
            widthElement.Add(column.Width)
            columnElement.Add(widthElement)

            Dim displayIndexElement = New XElement(nsDisplayIndex)
            displayIndexElement.Add(column.DisplayIndex)
            columnElement.Add(displayIndexElement)

            Dim visibilityElement = New XElement(nsVisibility)
            visibilityElement.Add(column.Visibility)
            columnElement.Add(visibilityElement)

            Dim sortDirectionElement = New XElement(nsSortDirection)
            ' SortDirection is Nothing for an unsorted column, so nothing is added and the element
            ' stays empty; Deserialize treats an empty value as unsorted.
            sortDirectionElement.Add(column.SortDirection)
            columnElement.Add(sortDirectionElement)

            columnsElement.Add(columnElement)

        Next

        topElement.Add(columnsElement)

        Return topElement
    End Function

    ''' <summary>
    ''' Restores what Serialize wrote, matching Column elements to Columns by position. Display
    ''' indexes are set in ascending order, so each column lands where it was saved.
    ''' </summary>
    Public Sub Deserialize(ByVal element As XElement)
        ' Each Column element must hold Width, DisplayIndex, Visibility and SortDirection
        ' children; elements or columns beyond the shorter of the two lists are ignored.
        Dim columnElements = element.Elements("Columns").Elements("Column").ToList()
        Dim displayIndexes As New SortedList(Of Integer, DataGridColumn)

        For index = 0 To Math.Min(columnElements.Count, Columns.Count) - 1
            Dim column = Columns(index)
            Dim columnElement = columnElements(index)

            column.Width = CType(New DataGridLengthConverter().ConvertFromInvariantString(columnElement.Element("Width").Value), DataGridLength)
            ' A repeated DisplayIndex value makes SortedList.Add throw.
            displayIndexes.Add(CInt(columnElement.Element("DisplayIndex").Value), column)
            column.Visibility = CType([Enum].Parse(GetType(Visibility), columnElement.Element("Visibility").Value), Visibility)

            Dim sortDirection As String = columnElement.Element("SortDirection").Value
            If sortDirection <> "" Then
                column.SortDirection = CType([Enum].Parse(GetType(ComponentModel.ListSortDirection), sortDirection), ComponentModel.ListSortDirection)
                ' Sort descriptions are appended in column order, so the first sorted column in
                ' Columns becomes the primary sort key.
                Items.SortDescriptions.Add(New ComponentModel.SortDescription(column.SortMemberPath, column.SortDirection.Value))
            End If
        Next

        ' Example: saved indexes 2, 0 and 1 for columns A, B and C are applied as B=0, then C=1,
        ' then A=2.
        For Each pair In displayIndexes
            pair.Value.DisplayIndex = pair.Key
        Next
    End Sub

End Class
