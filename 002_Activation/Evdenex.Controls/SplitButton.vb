Namespace Global.Evdenex.Controls

    ''' <summary>
    ''' A toolbar button with a popup of further controls (PopupContent). The arrow beside the button opens the
    ''' popup on the side that SplitButtonService.Placement names. An unpinned popup closes on a click outside it;
    ''' a pinned one stays open. Clicks of the controls inside go no further than this button, so its own Click
    ''' handlers see only clicks on the button itself.
    ''' </summary>
    Public Class SplitButton
        Inherits Button

        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(SplitButton))
        Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(ImageSource), GetType(SplitButton))
        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(SplitButton), New PropertyMetadata(False))
        Public Shared ReadOnly IsShowPinProperty As DependencyProperty = DependencyProperty.Register("IsShowPin", GetType(Boolean), GetType(SplitButton), New PropertyMetadata(False))
        Public Shared ReadOnly IsPinnedProperty As DependencyProperty = DependencyProperty.Register("IsPinned", GetType(Boolean), GetType(SplitButton),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsPinnedChanged))
        Public Shared ReadOnly IsPopupOpenedProperty As DependencyProperty = DependencyProperty.Register("IsPopupOpened", GetType(Boolean), GetType(SplitButton),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsPopupOpenedChanged))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(SplitButton), New FrameworkPropertyMetadata(GetType(SplitButton)))
        End Sub

        Public Sub New()
            Me.AddHandler(ClickEvent, New RoutedEventHandler(AddressOf OnAnyClick))
        End Sub

        ''' <summary>The controls shown in the popup, in order.</summary>
        Public ReadOnly Property PopupContent As New ObservableCollection(Of Object)

        ''' <summary>The button whose popup holds this one. Pinning this button pins that one too.</summary>
        Public Property ParentSplitButton As SplitButton

        Public Property Text As String
            Get
                Return GetValue(TextProperty)
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        Public Property Icon As ImageSource
            Get
                Return GetValue(IconProperty)
            End Get
            Set(value As ImageSource)
                SetValue(IconProperty, value)
            End Set
        End Property

        ''' <summary>Marks the button as the current tool.</summary>
        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        ''' <summary>Shows the pin in the popup.</summary>
        Public Property IsShowPin As Boolean
            Get
                Return GetValue(IsShowPinProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsShowPinProperty, value)
            End Set
        End Property

        Public Property IsPinned As Boolean
            Get
                Return GetValue(IsPinnedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsPinnedProperty, value)
            End Set
        End Property

        Public Property IsPopupOpened As Boolean
            Get
                Return GetValue(IsPopupOpenedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsPopupOpenedProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' A press in the popup stays there, so it neither presses this button nor drags what holds it.
            AddHandler CType(GetTemplateChild("PART_Popup"), Popup).MouseLeftButtonDown, Sub(s, e) e.Handled = True
        End Sub

        Private Sub OnAnyClick(sender As Object, e As RoutedEventArgs)
            If e.OriginalSource IsNot Me Then
                e.Handled = True
            End If
        End Sub

        Private Shared Sub OnIsPinnedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim parent = CType(d, SplitButton).ParentSplitButton
            If parent IsNot Nothing Then
                parent.IsPinned = e.NewValue
            End If
        End Sub

        Private Shared Sub OnIsPopupOpenedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' A closing popup takes the popups of the buttons inside it along.
            If Not e.NewValue Then
                For Each item In CType(d, SplitButton).PopupContent
                    Dim child = TryCast(item, SplitButton)
                    If child IsNot Nothing Then
                        child.IsPopupOpened = False
                    End If
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The side on which the popups of this library open, set by the toolbar from the screen edge it is docked to.
    ''' </summary>
    Public NotInheritable Class SplitButtonService

        Private Shared _placement As PlacementMode = PlacementMode.Right

        ''' <summary>Raised when Placement changes, so that popups bound to it follow.</summary>
        Public Shared Event PlacementChanged As EventHandler

        Public Shared Property Placement As PlacementMode
            Get
                Return _placement
            End Get
            Set(value As PlacementMode)
                _placement = value
                RaiseEvent PlacementChanged(Nothing, EventArgs.Empty)
            End Set
        End Property

    End Class

    Public NotInheritable Class SplitButtonExtension

        ''' <summary>
        ''' The nearest SplitButton that holds the element, also across its popup; Nothing when there is none.
        ''' </summary>
        Public Shared Function FindAncestor(element As DependencyObject) As SplitButton
            Dim current = element
            While current IsNot Nothing AndAlso TypeOf current IsNot SplitButton
                ' The logical parent leads out of a popup; elements without one follow the visual tree.
                Dim parent = LogicalTreeHelper.GetParent(current)
                If parent Is Nothing AndAlso TypeOf current Is Visual Then
                    parent = VisualTreeHelper.GetParent(current)
                End If
                current = parent
            End While
            Return current
        End Function

    End Class

End Namespace
