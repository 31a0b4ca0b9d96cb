' Previews each drawing paper on its own page in a DocumentViewer and routes the viewer's print
' button through a kept PrintDialog. The print ticket and queue live in shared fields, so settings
' chosen in one preview carry over to later instances. Cancelling the dialog rebuilds the preview
' for the possibly changed printable area. Printing sends either the whole document or only the
' chosen page range.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Evdenex.Ex.Extensions

Partial Public Class PrintPreviewControl
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shared across instances: the first load stores the dialog defaults, and later loads reuse
    ''' them.
    ''' </summary>
    Protected Shared _printTicket As Printing.PrintTicket
    Protected Shared _printQueue As Printing.PrintQueue
    Private _print As PrintDialog

    Private Sub Viewer_Loaded(sender As Object, e As RoutedEventArgs)
        _print = New PrintDialog
        _print.PageRangeSelection = System.Windows.Controls.PageRangeSelection.AllPages
        _print.UserPageRangeEnabled = True
        ' Landscape reaches only the ticket of the first load; once a ticket is stored, it
        ' replaces this one.
        _print.PrintTicket.PageOrientation = Printing.PageOrientation.Landscape '横向
        If Not IsNothing(_printTicket) Then
            _print.PrintTicket = _printTicket
        Else
            _printTicket = _print.PrintTicket
        End If

        If Not IsNothing(_printQueue) Then
            _print.PrintQueue = _printQueue
        Else
            _printQueue = _print.PrintQueue
        End If
        SetDocumentView()
        Dim btn As Button = GetPrintButton(DocumentViewer)
        If Not IsNothing(btn) Then
            ' Clearing the command stops the viewer's built-in print action, so only
            ' ShowPrintDialog handles the click.
            btn.Command = Nothing
            AddHandler btn.Click, AddressOf ShowPrintDialog
        End If
    End Sub

    Private Sub ShowPrintDialog(sender As Object, e As RoutedEventArgs)
        Dim result = _print.ShowDialog
        ' ShowDialog returns a nullable Boolean; when it has no value, neither branch runs.
        If (result = False) Then
            _printTicket = _print.PrintTicket
            _printQueue = _print.PrintQueue
            SetDocumentView()
        ElseIf result Then
            Dim dp As Documents.DocumentPaginator = DocumentViewer.Document.DocumentPaginator
            If _print.PageRangeSelection = PageRangeSelection.UserPages Then
                dp = New PageRangePaginator(DocumentViewer.Document.DocumentPaginator, _print.PageRange)
            End If
            _print.PrintDocument(dp, String.Empty)
            ' After printing, the control stops taking input.
            Me.IsHitTestVisible = False
        End If
    End Sub

    Private Sub SetDocumentView()
        DocumentViewer.Document = CreatePrintDocument(_print.PrintableAreaWidth, _print.PrintableAreaHeight, New Thickness(20))
    End Sub

    Private Function CreatePrintDocument(width As Double, height As Double, margin As Thickness) As FixedDocument
        Dim document As New FixedDocument()
        For i As Integer = 0 To MainViewModel.Current.IDrawBoard.DrawingPapers.PaperCount - 1
            Dim brush As New VisualBrush(MainViewModel.Current.IDrawBoard.DrawingPapers.GetPaper(i))
            brush.AlignmentX = AlignmentX.Center
            brush.AlignmentY = AlignmentY.Center
            ' Uniform stretch with centered alignment fits the whole paper into the grid and keeps
            ' its aspect ratio.
            brush.Stretch = Stretch.Uniform
            brush.TileMode = TileMode.None

            Dim paperGrid As New Grid()
            paperGrid.Margin = margin
            paperGrid.Background = brush
            ' The grid size comes from the dialog's printable area. For example, a printable width
            ' of 1056 with the 20 margin on each side gives a 1016-wide grid.
            paperGrid.Width = _print.PrintableAreaWidth - paperGrid.Margin.Left - paperGrid.Margin.Right
            paperGrid.Height = _print.PrintableAreaHeight - paperGrid.Margin.Top - paperGrid.Margin.Bottom
            document.Pages.Add(CreatePage(paperGrid, width, height))
        Next
        Return document
    End Function

    Private Function CreatePage(element As UIElement, width As Double, height As Double) As PageContent
        Dim page As New FixedPage() With {
        .Width = width,
        .Height = height
        }
        page.Children.Add(element)
        Dim c As New PageContent()
        ' PageContent takes its FixedPage through IAddChild.AddChild.
        CType(c, IAddChild).AddChild(page)
        Return c
    End Function

    Private Shared Function GetPrintButton(view As DocumentViewer) As Button
        Dim toolBar As ToolBar = view.FindChildOfType(Of ToolBar)()
        ' The toolbar's first item is taken as the print button. An empty toolbar or a non-Button
        ' first item makes this line throw.
        Return If(Not IsNothing(toolBar), CType(toolBar.Items(0), Button), Nothing)

    End Function

End Class
