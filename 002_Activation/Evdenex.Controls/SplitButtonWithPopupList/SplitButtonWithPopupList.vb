Namespace Global.Evdenex.Controls.SplitButtonWithPopupList

    Public Enum SplitButtonMode
        ''' <summary>The button, with an arrow that opens the list when Items has entries.</summary>
        Split = 0
        ''' <summary>The button alone.</summary>
        Button = 2
    End Enum

    ''' <summary>An entry of a SplitButtonWithPopupList; Tag tells the entries apart.</summary>
    Public Class ButtonInfo
        Public Property Tag As Object
    End Class

    ''' <summary>
    ''' A toolbar button with a popup list of entries (Items). Picking an entry closes the list and raises
    ''' SendCommand with it; the button's own Click is raised only by the button itself.
    ''' </summary>
    Public Class SplitButtonWithPopupList
        Inherits Button

        Public Shared ReadOnly ModeProperty As DependencyProperty = DependencyProperty.Register("Mode", GetType(SplitButtonMode), GetType(SplitButtonWithPopupList), New PropertyMetadata(SplitButtonMode.Split))

        Public Event SendCommand(sender As Object, e As ButtonInfo)

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(SplitButtonWithPopupList), New FrameworkPropertyMetadata(GetType(SplitButtonWithPopupList)))
        End Sub

        Public Sub New()
            Me.AddHandler(ClickEvent, New RoutedEventHandler(AddressOf OnAnyClick))
        End Sub

        Public Property Mode As SplitButtonMode
            Get
                Return GetValue(ModeProperty)
            End Get
            Set(value As SplitButtonMode)
                SetValue(ModeProperty, value)
            End Set
        End Property

        ''' <summary>The entries of the list.</summary>
        Public ReadOnly Property Items As New ObservableCollection(Of ButtonInfo)

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' A press in the popup stays there, so it neither presses this button nor drags what holds it.
            AddHandler CType(GetTemplateChild("PART_Popup"), Popup).MouseLeftButtonDown, Sub(s, e) e.Handled = True
        End Sub

        Private Sub OnAnyClick(sender As Object, e As RoutedEventArgs)
            If e.OriginalSource Is Me Then
                Return
            End If
            e.Handled = True
            Dim info = TryCast(CType(e.OriginalSource, FrameworkElement).DataContext, ButtonInfo)
            If info IsNot Nothing Then
                CType(GetTemplateChild("PART_Popup"), Popup).IsOpen = False
                RaiseEvent SendCommand(Me, info)
            End If
        End Sub

    End Class

End Namespace
