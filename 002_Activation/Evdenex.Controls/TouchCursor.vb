Namespace Global.Evdenex.Controls

    ''' <summary>
    ''' Draws a cursor over an element, centred on the mouse, stylus or touch point, for elements whose own cursor
    ''' is hidden. The factory makes the cursor each time the pointer enters the element; the cursor goes when it
    ''' leaves.
    ''' </summary>
    Public Class TouchCursor(Of T As UIElement)

        ''' <summary>
        ''' The size passed to the factory, so the cursor it makes can fit 32 by 32.
        ''' </summary>
        Private Shared ReadOnly CursorSize As New Size(32, 32)

        Private ReadOnly _element As T
        Private ReadOnly _factory As Func(Of T, Size, UIElement)
        Private _adorner As CursorAdorner

        Public Sub New(element As T, factory As Func(Of T, Size, UIElement))
            _element = element
            _factory = factory
            ' Preview events arrive even when a child of the element handles the move, so the
            ' cursor keeps following.
            AddHandler element.PreviewMouseMove, Sub(s, e) MoveTo(e.GetPosition(element))
            AddHandler element.PreviewStylusMove, Sub(s, e) MoveTo(e.GetPosition(element))
            AddHandler element.MouseLeave, Sub(s, e) Hide()
            AddHandler element.StylusLeave, Sub(s, e) Hide()
        End Sub

        Private Sub MoveTo(position As Point)
            If _adorner Is Nothing Then
                ' Made on the first move after each leave, so the factory runs again each time the
                ' pointer comes back.
                _adorner = New CursorAdorner(_element, _factory(_element, CursorSize))
                AdornerLayer.GetAdornerLayer(_element).Add(_adorner)
            End If
            _adorner.MoveTo(position)
        End Sub

        Private Sub Hide()
            If _adorner IsNot Nothing Then
                AdornerLayer.GetAdornerLayer(_element).Remove(_adorner)
                ' Cleared so that the next move builds and adds a fresh adorner.
                _adorner = Nothing
            End If
        End Sub

    End Class

    Friend NotInheritable Class CursorAdorner
        Inherits Adorner

        Private ReadOnly _cursor As UIElement
        Private _position As Point

        Public Sub New(element As UIElement, cursor As UIElement)
            MyBase.New(element)
            _cursor = cursor
            ' The cursor takes no hit tests, so presses and moves reach the element beneath it.
            IsHitTestVisible = False
            ' Together with VisualChildrenCount and GetVisualChild, this makes the cursor the
            ' adorner's single visual child, so it gets measured, arranged and drawn.
            AddVisualChild(cursor)
        End Sub

        Public Sub MoveTo(position As Point)
            _position = position
            ' Only the arrange pass is redone. ArrangeOverride then places the cursor at the new
            ' point without measuring again.
            InvalidateArrange()
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _cursor
        End Function

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            ' Unbounded space lets the cursor take its own desired size.
            _cursor.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Return MyBase.MeasureOverride(constraint)
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            Dim size = _cursor.DesiredSize
            ' Centres the cursor on the point. For example, (100,60) with a 32 by 32 cursor gives
            ' a box with its corner at (84,44).
            _cursor.Arrange(New Rect(New Point(_position.X - size.Width / 2, _position.Y - size.Height / 2), size))
            Return finalSize
        End Function

    End Class

End Namespace
