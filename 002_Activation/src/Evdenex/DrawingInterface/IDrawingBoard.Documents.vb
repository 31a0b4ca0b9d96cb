Imports System.Windows

Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' The board's document: its pages saved to and read from the board's package file, and pictures made of them.
''' </summary>
Partial Public Interface IDrawingBoard
    ''' <summary>
    ''' The working folder of the open document: the files of an opened package are unpacked into it, and the
    ''' auto-save writes the document there.
    ''' </summary>
    Property LanuchPath As String
    ''' <summary>False while a package is being read.</summary>
    ReadOnly Property IsPageLoadingCompleted As Boolean
    ''' <summary>Starts an empty document: no pages.</summary>
    Sub FileNew()
    ''' <summary>Closes the document: its pages are removed.</summary>
    Sub FileExit()
    ''' <summary>
    ''' Reads a package; replace removes the current pages first, else the package's pages follow them. Returns
    ''' False when the file is not a board package.
    ''' </summary>
    Function FileOpenPackage(path As String, replace As Boolean) As Boolean
    ''' <summary>The working copy's read: FileOpenPackage.</summary>
    Function FileOpen(path As String, replace As Boolean) As Boolean
    ''' <summary>
    ''' Writes the pages with the given indexes (Nothing or none for all) into a package; isCopy is True for a
    ''' copy (save as, export) rather than the document's own file.
    ''' </summary>
    Sub FileSavePackage(path As String, pages As IList(Of Integer), isCopy As Boolean)
    ''' <summary>The working copy's save (auto-save): FileSavePackage, skipped while a page forbids saving.</summary>
    Sub FileSave(path As String, pages As IList(Of Integer), isCopy As Boolean)
    ''' <summary>
    ''' The apps, comma-separated, whose links the package at path holds, or the document when path is Nothing.
    ''' </summary>
    Function Apps(path As String) As String
    ''' <summary>Writes a picture of a page; format is the file extension, e.g. ".png".</summary>
    Sub ExportPage(index As Integer, format As String, path As String)
    ''' <summary>
    ''' Writes the selection: a picture for a picture extension, else a package holding just the selection, which
    ''' can be dropped onto a page again.
    ''' </summary>
    Sub ExportSelectedElements(extension As String, path As String)
    ''' <summary>
    ''' Hands each stroke and element of a page to the callback, one by one: a picture of it, its place and size.
    ''' </summary>
    Sub ProcessAnnotationToOffice(pageIndex As Integer, callback As AnnotationToPPFCallback)
End Interface
End Namespace
