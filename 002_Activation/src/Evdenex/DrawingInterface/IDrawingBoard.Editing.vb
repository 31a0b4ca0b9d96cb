Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' Editing the current page's selection of strokes and elements, and what each edit needs (the Can properties).
''' </summary>
Partial Public Interface IDrawingBoard
    Sub Undo()
    Sub Redo()
    Sub Copy()
    Sub Cut()
    Sub Paste()
    ''' <summary>Copies the selection onto the page, a little below and to the right, and selects the copy.</summary>
    Sub Clone()
    Sub SelectAll()
    ''' <summary>Selects what is not selected, and only that.</summary>
    Sub Inverse()
    Sub DeSelectAll()
    ''' <summary>Deletes the selection, but for what is locked.</summary>
    Sub Del()
    ''' <summary>Removes everything from the current page.</summary>
    Sub Clear()
    ''' <summary>Grouped strokes and elements are selected together.</summary>
    Sub Group()
    Sub Ungroup()
    ''' <summary>Locked strokes and elements can't be moved, resized or deleted.</summary>
    Sub Lock()
    Sub Unlock()
    Sub Mirror(direction As MirrorDirection)
    ''' <summary>Shows handles on the corners of the selected line or polygon, to drag them.</summary>
    Sub EditShape()
    ''' <summary>Lets the selected text be typed into.</summary>
    Sub EditText()
    ''' <summary>One step up among the page's elements.</summary>
    Sub BringToFront()
    ''' <summary>One step down among the page's elements.</summary>
    Sub SendToBack()
    Sub BringToTop()
    Sub SendToBottom()
    Sub EditRender(kind As ElementShowKind)

    ReadOnly Property CanCopy As Boolean
    ReadOnly Property CanCut As Boolean
    ReadOnly Property CanPaste As Boolean
    ReadOnly Property CanSelectAll As Boolean
    ReadOnly Property CanDeSelectAll As Boolean
    ReadOnly Property CanDel As Boolean
    ReadOnly Property CanGroup As Boolean
    ReadOnly Property CanUnGroup As Boolean
    ReadOnly Property CanLock As Boolean
    ReadOnly Property CanUnLock As Boolean
    ReadOnly Property CanMirror As Boolean
    ReadOnly Property CanEditShape As Boolean
    ReadOnly Property CanEditText As Boolean
    ReadOnly Property CanRenderNormal As Boolean
    ReadOnly Property CanRenderAsIcon As Boolean
    ReadOnly Property CanRenderHidden As Boolean
End Interface
End Namespace
