Imports Microsoft.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Linq

Public Class DataGridListView
    Inherits DataGrid

    ''' <summary>
    ''' Columns are declared by hand, with single full-row selection and only column headers
    ''' shown.
    ''' </summary>
    Public Sub New()
        AutoGenerateColumns = False
        GridLinesVisibility = DataGridGridLinesVisibility.None
        HeadersVisibility = DataGridHeadersVisibility.Column
        SelectionUnit = DataGridSelectionUnit.FullRow
        CanUserResizeRows = False
        RowHeaderWidth = 0
        VerticalContentAlignment = System.Windows.VerticalAlignment.Center
    End Sub

    ''' <summary>
    ''' Produces one Column element per column, in Columns collection order. DisplayIndex is
    ''' stored separately so the on-screen order can be restored.
    ''' </summary>
    Public Function Serialize() As XElement
        ' No namespace, so the element names are plain.
        Dim ns As XNamespace = XNamespace.Get("")
        Dim nsColumn = ns.GetName("Column")
        Dim nsWidth = ns.GetName("Width")
        Dim nsDisplayIndex = ns.GetName("DisplayIndex")
        Dim nsVisibility = ns.GetName("Visibility")
        Dim nsSortDirection = ns.GetName("SortDirection")

        ' The root element is named after the grid's Name, so Name must be a valid XML name.
        Dim topElement = New XElement(Name)
        Dim columnsElement = New XElement("Columns")

        For Each column In Columns
            Dim columnElement = New XElement(nsColumn)

            Dim widthElement = New XElement(nsWidth)
            ' The value is stored as its text form, for example "Auto", "*" or "120".
            widthElement.Add(column.Width)
            columnElement.Add(widthElement)

            Dim displayIndexElement = New XElement(nsDisplayIndex)
            displayIndexElement.Add(column.DisplayIndex)
            columnElement.Add(displayIndexElement)

            Dim visibilityElement = New XElement(nsVisibility)
            visibilityElement.Add(column.Visibility)
            columnElement.Add(visibilityElement)

            Dim sortDirectionElement = New XElement(nsSortDirection)
            ' An unsorted column has no SortDirection, so its element is written empty.
            sortDirectionElement.Add(column.SortDirection)
            columnElement.Add(sortDirectionElement)

            columnsElement.Add(columnElement)

        Next

        topElement.Add(columnsElement)

        Return topElement
    End Function

End Class
