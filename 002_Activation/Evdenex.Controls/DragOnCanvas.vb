Namespace Global.Evdenex.Controls

    ''' <summary>
    ''' Lets the user drag an element that sits on a Canvas by pressing on it where no control takes the press.
    ''' After a drag that moved it, moved runs and then dropped.
    ''' </summary>
    Public NotInheritable Class DragOnCanvas

        ''' <summary>
        ''' Holds the one DragOnCanvas of each element. Because it is private, only
        ''' EnableDragOnCanvas reads or sets it.
        ''' </summary>
        Private Shared ReadOnly DragProperty As DependencyProperty = DependencyProperty.RegisterAttached("Drag", GetType(DragOnCanvas), GetType(DragOnCanvas))

        Private ReadOnly _element As FrameworkElement
        Private _moved As Action
        Private _dropped As Action
        Private _isPressed As Boolean
        Private _hasMoved As Boolean
        Private _start As Point
        Private _startLeft As Double
        Private _startTop As Double

        ''' <summary>
        ''' Private, so handlers are hooked only through EnableDragOnCanvas, once for each element.
        ''' </summary>
        Private Sub New(element As FrameworkElement)
            _element = element
            AddHandler element.MouseLeftButtonDown, AddressOf OnDown
            AddHandler element.MouseMove, AddressOf OnMove
            AddHandler element.MouseLeftButtonUp, AddressOf OnUp
        End Sub

        ''' <summary>
        ''' Makes the element draggable. Calling it again for the same element only replaces the two actions.
        ''' </summary>
        Public Shared Sub EnableDragOnCanvas(element As FrameworkElement, moved As Action, dropped As Action)
            Dim drag = CType(element.GetValue(DragProperty), DragOnCanvas)
            If drag Is Nothing Then
                drag = New DragOnCanvas(element)
                element.SetValue(DragProperty, drag)
            End If
            drag._moved = moved
            drag._dropped = dropped
        End Sub

        ''' <summary>
        ''' The parent is expected to be the Canvas. Positions measured against it stay steady while
        ''' the element itself moves under the pointer.
        ''' </summary>
        Private Function GetCanvas() As IInputElement
            Return TryCast(VisualTreeHelper.GetParent(_element), IInputElement)
        End Function

        Private Sub OnDown(sender As Object, e As MouseButtonEventArgs)
            _start = e.GetPosition(GetCanvas())
            _startLeft = Canvas.GetLeft(_element)
            _startTop = Canvas.GetTop(_element)
            ' Canvas.GetLeft and GetTop give NaN when they were never set; the element then counts
            ' as sitting at 0.
            If Double.IsNaN(_startLeft) Then _startLeft = 0
            If Double.IsNaN(_startTop) Then _startTop = 0
            _hasMoved = False
            ' Capture keeps move and up events coming when a fast drag leaves the element. If
            ' capture fails, the press is ignored.
            _isPressed = _element.CaptureMouse()
        End Sub

        Private Sub OnMove(sender As Object, e As MouseEventArgs)
            If Not _isPressed OrElse e.LeftButton <> MouseButtonState.Pressed Then
                Return
            End If
            Dim position = e.GetPosition(GetCanvas())
            ' A move event at the press point does not count as a drag, so a click alone sets no
            ' position.
            If position = _start Then
                Return
            End If
            ' The offset from the press is added to the starting place. For example, a start at
            ' left 100, a press at (50,50) and the pointer now at (80,45) give left 130 and top 5
            ' less than at the start.
            Canvas.SetLeft(_element, _startLeft + position.X - _start.X)
            Canvas.SetTop(_element, _startTop + position.Y - _start.Y)
            _hasMoved = True
        End Sub

        Private Sub OnUp(sender As Object, e As MouseButtonEventArgs)
            If Not _isPressed Then
                Return
            End If
            _isPressed = False
            _element.ReleaseMouseCapture()
            ' Both actions run only after a real move, moved before dropped; a click without
            ' movement runs neither.
            If _hasMoved Then
                _moved?.Invoke()
                _dropped?.Invoke()
            End If
        End Sub

    End Class

End Namespace

