Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Namespace Global.Evdenex.Resources
''' <summary>
''' The interface language. Each language is a ResourceDictionary of strings in "Languages\&lt;culture&gt;.xaml" beside
''' the program (zh-CN.xaml, en-US.xaml); the loaded one is merged into the application's resources, where the
''' strings are looked up by key.
''' </summary>
Public NotInheritable Class LanguageManager
    Private Shared ReadOnly _current As New LanguageManager()

    Private _dictionary As ResourceDictionary
    Private _languages As SortedList(Of String, String)

    Private Sub New()
        CurrentCultureLanguage = DefaultLanguage
    End Sub

    Public Shared ReadOnly Property Current As LanguageManager
        Get
            Return _current
        End Get
    End Property

    ''' <summary>Raised after a language is loaded, with the culture names before and after.</summary>
    Public Event LanguageChanged(oldLanguage As String, newLanguage As String)

    ''' <summary>The program's own language, used when no dictionary fits the culture asked for.</summary>
    Public ReadOnly Property DefaultLanguage As String
        Get
            Return "zh-CN"
        End Get
    End Property

    ''' <summary>The culture name of the loaded language.</summary>
    Public ReadOnly Property CurrentCultureLanguage As String

    Private Shared ReadOnly Property Folder As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages")
        End Get
    End Property

    ''' <summary>
    ''' The languages there are dictionaries for: culture name (the file name) to the language's own name.
    ''' </summary>
    Public ReadOnly Property LanguageRregion As SortedList(Of String, String)
        Get
            If _languages Is Nothing Then
                Dim languages As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If Directory.Exists(Folder) Then
                    For Each file In Directory.GetFiles(Folder, "*.xaml")
                        Dim name As String = Path.GetFileNameWithoutExtension(file)
                        languages(name) = New CultureInfo(name).NativeName
                    Next
                End If
                _languages = languages
            End If
            Return _languages
        End Get
    End Property

    Public Function IsRTL() As Boolean
        Return New CultureInfo(CurrentCultureLanguage).TextInfo.IsRightToLeft
    End Function

    ''' <summary>
    ''' Loads the language of the user's interface culture.
    ''' </summary>
    Public Sub LoadCurrentCultureLanguage()
        LoadLanguageByCultureName(CultureInfo.CurrentUICulture.Name)
    End Sub

    ''' <summary>
    ''' Loads the dictionary of the culture ("en-US"); without one, that of another culture of the same language
    ''' ("en-GB" for "en-US"); without that, the default language's. It replaces the previous one in the
    ''' application's resources.
    ''' </summary>
    Public Sub LoadLanguageByCultureName(cultureName As String)
        Dim name As String = FindLanguage(cultureName)
        Dim dictionary As ResourceDictionary
        Using stream As Stream = File.OpenRead(Path.Combine(Folder, name & ".xaml"))
            dictionary = CType(XamlReader.Load(stream), ResourceDictionary)
        End Using
        Dim merged = Application.Current.Resources.MergedDictionaries
        If _dictionary IsNot Nothing Then merged.Remove(_dictionary)
        merged.Add(dictionary)
        _dictionary = dictionary

        Dim oldLanguage As String = CurrentCultureLanguage
        _CurrentCultureLanguage = name
        RaiseEvent LanguageChanged(oldLanguage, name)
    End Sub

    Private Function FindLanguage(cultureName As String) As String
        If String.IsNullOrEmpty(cultureName) Then Return DefaultLanguage
        Dim index As Integer = LanguageRregion.IndexOfKey(cultureName)
        If index >= 0 Then Return LanguageRregion.Keys(index)
        Dim language As String = cultureName.Split("-"c)(0)
        For Each key In LanguageRregion.Keys
            If String.Equals(key.Split("-"c)(0), language, StringComparison.OrdinalIgnoreCase) Then Return key
        Next
        Return DefaultLanguage
    End Function
End Class
End Namespace
