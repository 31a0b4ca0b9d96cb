Namespace Global.Evdenex.Controls.AttachedBehaviours

    ''' <summary>
    ''' Reordering of a ListBox by drag and drop. With IsEnabled set on a list, an item dragged onto another raises
    ''' MoveItem with the two indexes; the handlers move the item in the list's source.
    ''' </summary>
    Public NotInheritable Class DragAndDrop

        ''' <summary>
        ''' The attached flag: setting it to True on a ListBox wires that list for reordering
        ''' through OnIsEnabledChanged, and the default is False.
        ''' </summary>
        Public Shared ReadOnly IsEnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean), GetType(DragAndDrop), New PropertyMetadata(False, AddressOf OnIsEnabledChanged))

        ''' <summary>
        ''' Shared, so one event serves every enabled list and a handler gets only the two indexes,
        ''' not the list they belong to. For example, dropping the item at index 1 onto the item at
        ''' index 3 raises MoveItem(1, 3).
        ''' </summary>
        Public Shared Event MoveItem(sourceIndex As Integer, targetIndex As Integer)

        Public Shared Sub SetIsEnabled(list As ListBox, value As Boolean)
            list.SetValue(IsEnabledProperty, value)
        End Sub

        ''' <summary>The item whose container lies under the point of the list; Nothing when there is none.</summary>
        Public Shared Function GetObjectDataFromPoint(list As ListBox, point As Point) As Object
            ' InputHitTest gives the deepest element under the point, in the list's coordinates,
            ' such as a TextBlock inside an item template. The loop then climbs to its
            ' ListBoxItem.
            Dim element = TryCast(list.InputHitTest(point), DependencyObject)
            While element IsNot Nothing AndAlso element IsNot list
                If TypeOf element Is ListBoxItem Then
                    ' Turns the container back into the data item, so the caller gets the same
                    ' object that list.Items holds and can pass it to IndexOf.
                    Return list.ItemContainerGenerator.ItemFromContainer(element)
                End If
                element = VisualTreeHelper.GetParent(element)
            End While
            Return Nothing
        End Function

        Private Shared Sub OnIsEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim list = TryCast(d, ListBox)
            ' Only a change to True on a ListBox does anything. Any other element, or a change to
            ' False, returns here.
            If list Is Nothing OrElse Not e.NewValue Then
                Return
            End If
            list.AllowDrop = True
            Dim start As Point? = Nothing
            ' start is captured by all three lambdas, so each wired list keeps its own press point
            ' between its handlers.
            AddHandler list.PreviewMouseLeftButtonDown, Sub(s, a) start = a.GetPosition(list)
            AddHandler list.PreviewMouseMove, Sub(s, a)
                                                  If start Is Nothing OrElse a.LeftButton <> MouseButtonState.Pressed Then
                                                      Return
                                                  End If
                                                  ' Subtracting two Points gives a Vector from the
                                                  ' current position to the press point. For example,
                                                  ' a move from (10,10) to (16,10) gives X = -6.
                                                  Dim diff = start.Value - a.GetPosition(list)
                                                  ' A drag starts only once the pointer has gone past
                                                  ' the system's drag threshold on either axis, so a
                                                  ' plain click does not start one.
                                                  If Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance OrElse Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance Then
                                                      Dim data = GetObjectDataFromPoint(list, start.Value)
                                                      ' Cleared before the drag, so one press starts at
                                                      ' most one drag, and the next drag needs a new
                                                      ' press.
                                                      start = Nothing
                                                      If data IsNot Nothing Then
                                                          ' DoDragDrop runs until the drop ends, and the Drop
                                                          ' handler below runs within it.
                                                          DragDrop.DoDragDrop(list, data, DragDropEffects.Move)
                                                      End If
                                                  End If
                                              End Sub
            AddHandler list.Drop, Sub(s, a)
                                      ' The dragged item is read back from the first format of the
                                      ' data. Data that is not an item of this list gives -1.
                                      Dim sourceIndex = list.Items.IndexOf(a.Data.GetData(a.Data.GetFormats()(0)))
                                      Dim targetIndex = list.Items.IndexOf(GetObjectDataFromPoint(list, a.GetPosition(list)))
                                      ' A drop outside any item, on the item itself, or of foreign
                                      ' data gives no event.
                                      If sourceIndex >= 0 AndAlso targetIndex >= 0 AndAlso sourceIndex <> targetIndex Then
                                          RaiseEvent MoveItem(sourceIndex, targetIndex)
                                      End If
                                  End Sub
        End Sub

    End Class

End Namespace
