Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32
Namespace Global.Evdenex.Resources
''' <summary>
''' The chosen theme and colour set. The chosen colours are merged into the application's resources under the keys
''' "Theme.Foreground", "Theme.Background", "Theme.BorderBrush" and "Theme.BorderThickness"; the choice is kept in the
''' registry under HKEY_CURRENT_USER\Software\&lt;master key&gt;\Theme.
''' </summary>
Public NotInheritable Class ThemesManager
    Private Shared ReadOnly _current As New ThemesManager()

    Private Shared ReadOnly _themes As New List(Of Theme) From {
        New Theme("Visual_Studio_2012_Light",
                  New ThemeColor(Color.FromRgb(&H1E, &H1E, &H1E), Color.FromRgb(&HF5, &HF5, &HF5), Color.FromRgb(&HCC, &HCE, &HDB), 1),
                  New ThemeColor(Color.FromRgb(&H1E, &H1E, &H1E), Color.FromRgb(&HFF, &HFF, &HFF), Color.FromRgb(&H00, &H7A, &HCC), 1)),
        New Theme("Visual_Studio_2012_Dark",
                  New ThemeColor(Color.FromRgb(&HF1, &HF1, &HF1), Color.FromRgb(&H2D, &H2D, &H30), Color.FromRgb(&H3F, &H3F, &H46), 1),
                  New ThemeColor(Color.FromRgb(&HF1, &HF1, &HF1), Color.FromRgb(&H1E, &H1E, &H1E), Color.FromRgb(&H00, &H7A, &HCC), 1))
    }

    Private _masterKey As String
    Private _currentTheme As Theme = _themes(0)
    Private _currentColor As Integer
    Private _dictionary As ResourceDictionary

    Public Shared ReadOnly Property Current As ThemesManager
        Get
            Return _current
        End Get
    End Property

    Public Shared ReadOnly Property Themes As List(Of Theme)
        Get
            Return _themes
        End Get
    End Property

    ''' <summary>When True, each change of theme or colour is saved.</summary>
    Public Property CanSaveChange As Boolean

    Public Property CurrentTheme As Theme
        Get
            Return _currentTheme
        End Get
        Set(value As Theme)
            _currentTheme = value
            Apply()
            Save()
        End Set
    End Property

    ''' <summary>The index of the colour set in CurrentTheme.OptionalColors.</summary>
    Public Property CurrentColor As Integer
        Get
            Return _currentColor
        End Get
        Set(value As Integer)
            _currentColor = value
            Apply()
            Save()
        End Set
    End Property

    ''' <summary>
    ''' Puts the current theme's colours into the application's resources.
    ''' </summary>
    Public Sub Load()
        Apply()
    End Sub

    ''' <summary>
    ''' Sets the registry key the choice is kept under, and applies the choice saved there, if any.
    ''' </summary>
    Public Sub SetMasterKey(key As String)
        _masterKey = key
        Using saved As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
            If saved Is Nothing Then Return
            Dim theme As Theme = _themes.Find(Function(t) t.NameKey = TryCast(saved.GetValue("Name"), String))
            If theme Is Nothing Then Return
            _currentTheme = theme
            _currentColor = CInt(saved.GetValue("Color", 0))
        End Using
        Apply()
    End Sub

    Private ReadOnly Property KeyPath As String
        Get
            Return "Software\" & _masterKey & "\Theme"
        End Get
    End Property

    Private Sub Apply()
        Dim colors = _currentTheme.OptionalColors
        If colors.Count = 0 Then Return
        Dim color As ThemeColor = colors(Math.Max(0, Math.Min(_currentColor, colors.Count - 1)))
        Dim dictionary As New ResourceDictionary()
        dictionary("Theme.Foreground") = color.Foreground
        dictionary("Theme.Background") = color.Background
        dictionary("Theme.BorderBrush") = color.BorderBrush
        dictionary("Theme.BorderThickness") = color.BorderThickness
        Dim merged = Application.Current.Resources.MergedDictionaries
        If _dictionary IsNot Nothing Then merged.Remove(_dictionary)
        merged.Add(dictionary)
        _dictionary = dictionary
    End Sub

    Private Sub Save()
        If Not CanSaveChange OrElse String.IsNullOrEmpty(_masterKey) Then Return
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath)
            key.SetValue("Name", _currentTheme.NameKey)
            key.SetValue("Color", _currentColor)
        End Using
    End Sub
End Class
End Namespace
