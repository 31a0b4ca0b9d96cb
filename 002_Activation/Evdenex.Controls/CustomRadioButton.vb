Namespace Global.Evdenex.Controls

    ''' <summary>
    ''' A radio button of a toolbar popup: an icon, its content and a text below. A favourite shows a star.
    ''' </summary>
    Public Class CustomRadioButton
        Inherits RadioButton

        ''' <summary>
        ''' Text and Icon have no default metadata, so both are Nothing until they are set.
        ''' </summary>
        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(CustomRadioButton))
        Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(ImageSource), GetType(CustomRadioButton))
        ''' <summary>
        ''' A new button is not a favourite, so its star is hidden until IsFavorite is set.
        ''' </summary>
        Public Shared ReadOnly IsFavoriteProperty As DependencyProperty = DependencyProperty.Register("IsFavorite", GetType(Boolean), GetType(CustomRadioButton), New PropertyMetadata(False))

        ''' <summary>
        ''' Points the default style key at this type, so the button takes its template from the
        ''' style in this assembly's Themes/Generic.xaml rather than RadioButton's.
        ''' </summary>
        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(CustomRadioButton), New FrameworkPropertyMetadata(GetType(CustomRadioButton)))
        End Sub

        Public Property Text As String
            Get
                ' The wrappers only pass values to the dependency properties. Bindings and XAML
                ' set the properties directly and skip these setters, so logic placed in a setter
                ' would not always run.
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

        Public Property IsFavorite As Boolean
            Get
                Return GetValue(IsFavoriteProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsFavoriteProperty, value)
            End Set
        End Property

    End Class

End Namespace
