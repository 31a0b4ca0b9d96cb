Imports System.Collections.ObjectModel

Imports Evdenex.AppBox

Friend NotInheritable Class UrlCatalog
    Inherits ViewModelBase

#Region "Structure"

    ''' <summary>
    ''' 相似应用
    ''' </summary>
    Structure AppEntry
        ''' <summary>
        ''' _url may be left Nothing, in which case Url builds a default address from the name.
        ''' </summary>
        Private _appName As String
        Private _url As String

        Sub New(appName As String, url As String)
            _appName = appName
            _url = url
        End Sub

        ''' <summary>
        ''' Leaves _url as Nothing, so Url falls back to the generated address.
        ''' </summary>
        Sub New(appName As String)
            _appName = appName
        End Sub

        ''' <summary>
        ''' 相似应用下载地址
        ''' </summary>
        Public ReadOnly Property Url As String
            Get
                If String.IsNullOrEmpty(_url) Then
                    Return $"iapp://{_appName}/download/setup?from=accounts".ToLower()
                Else
                    Return _url
                End If
            End Get
        End Property
    End Structure

#End Region 'Structure

#Region "Static"
    ''' <summary>
    ''' Keyed by the lowercased Url of each entry, so lookups must use the same generated form.
    ''' </summary>
    Public Shared ReadOnly _lookup As Dictionary(Of String, AppEntry)

    ''' <summary>
    ''' Builds the seven entries once; two names producing the same URL would make Dictionary.Add
    ''' throw during type initialization.
    ''' </summary>
    Shared Sub New()
        Dim infos As New List(Of AppEntry)

        infos.Add(New AppEntry("oxfordreader"))
        infos.Add(New AppEntry("163classroom2018"))
        infos.Add(New AppEntry("k12"))
        infos.Add(New AppEntry("AwakeBoard"))
        infos.Add(New AppEntry("SEEWO"))
        infos.Add(New AppEntry("MFWhiteBoard"))
        infos.Add(New AppEntry("Physics"))

        Dim dic As New Dictionary(Of String, AppEntry)

        For Each info In infos
            dic.Add(info.Url.ToLower, info)
        Next

        _lookup = dic
    End Sub

#End Region 'Static

#Region "Properties"

    ''' <summary>
    ''' The setter is private and FillFiltered clears and refills this same collection, so bound
    ''' views get Clear and Add notifications instead of a new list.
    ''' </summary>
    Private _notifyList As ObservableCollection(Of AppEntry) = New ObservableCollection(Of AppEntry)()

    Public Property NotifyList As ObservableCollection(Of AppEntry)
        Get
            Return _notifyList
        End Get
        Private Set(value As ObservableCollection(Of AppEntry))
            _notifyList = value
            RaisePropertyChanged("NotifyList")
        End Set
    End Property

    ''' <summary>
    ''' Each name is turned into the same generated URL that keys _lookup, so only the seven known
    ''' names survive; others are dropped. When excludeInstalled is True, names the schema check
    ''' reports as installed are skipped.
    ''' </summary>
    Public Sub FillFiltered(accelerators() As String, ByVal excludeInstalled As Boolean)
        Dim oImpl = From accelerator In accelerators
                    Where Not excludeInstalled OrElse Not AppUrlSchemaExtension.IsInstalled(AppUrlSchema.Create(accelerator), True)
                    Select New AppEntry(accelerator).Url

        ' The LINQ query is deferred, so the installed check runs inside the loop below, after the
        ' list has been cleared.
        NotifyList.Clear()

        ' Input order is kept, and a name repeated in accelerators is added once per occurrence.
        For Each item In oImpl
            If _lookup.ContainsKey(item) Then
                NotifyList.Add(_lookup(item))
            End If
        Next
    End Sub

#End Region 'Properties

End Class 'UrlCatalog
