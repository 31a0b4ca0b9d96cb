Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Media

Imports Evdenex.DrawingInterface

Imports Newtonsoft.Json

''' <summary>
''' Singleton holding the user preferences; LoadSettings fills it from SettingsStore2 and
''' SaveSettings writes it back key by key. Every setter raises PropertyChanged with the storage key
''' string (for example "AutoSave.Interval") rather than the property name, so listeners must
''' compare against the *Key fields.
''' </summary>
Friend Class AppSettings
    Implements INotifyPropertyChanged

#Region "Const Key"

    ''' <summary>
    ''' Hide ToolTip progress(Delay 2 seconds) -Common
    ''' </summary>
    Public Shared ReadOnly ProgressHideTooltipKey As String = "Progress.HideTooltip"

    ''' <summary>
    ''' Default ImageType.
    ''' </summary>
    Public Shared ReadOnly ImagesDefaultExtensionKey As String = "Images.DefaultExtension"

    ''' <summary>
    ''' Cache Path Prefix.
    ''' </summary>
    Public Shared ReadOnly CachePathKey As String = "Cache.Path"

    ''' <summary>
    ''' Cache Max Capacity.
    ''' </summary>
    Public Shared ReadOnly CacheMaxCapacityKey As String = "Cache.MaxCapacity"

    ''' <summary>
    ''' App Working Path.
    ''' </summary>
    Public Shared ReadOnly AutoSaveWorkingBasePathKey As String = "AutoSave.WorkingBasePath"

    ''' <summary>
    ''' Hide Mouse Cursor When Pen is Writing.
    ''' </summary>
    Public Shared ReadOnly HideCursorOnWritingKey As String = "General.HideCursorOnWriting"

    ''' <summary>
    ''' AutoSave Enabled.
    ''' </summary>
    Public Shared ReadOnly AutoSaveIsEnabledKey As String = "AutoSave.Enabled"
    ''' <summary>
    ''' AutoSave Interval.
    ''' </summary>
    Public Shared ReadOnly AutoSaveIntervalKey As String = "AutoSave.Interval"

    ''' <summary>
    ''' Toolbar Scale Factor.
    ''' </summary>
    Public Shared ReadOnly ViewToolbarScaleFactorKey As String = "ToolbarScaleFactor"


    ''' <summary>
    ''' FinePen Enabled:True or False
    ''' </summary>
    Public Shared ReadOnly FinePenEnabledKey As String = "FinePenEnabled"

    ''' <summary>
    ''' PalmRecognition Enabled.
    ''' </summary>
    Public Shared ReadOnly PalmRecognitionKey As String = "PalmRecognition"

    ''' <summary>
    ''' Allow App AutoUpdate.
    ''' </summary>
    Public Shared ReadOnly AllowAutoUpdateKey As String = "AllowAutoUpdate"

    ''' <summary>
    ''' Page default background.
    ''' </summary>
    Public Shared ReadOnly PageDefaultBackgroundKey As String = "PageDefaultBackground"

    ''' <summary>
    ''' Current Locale
    ''' </summary>
    Public Shared ReadOnly LocaleKey As String = "Locale"

    ''' <summary>
    ''' Default Drawing Brush Color.
    ''' </summary>
    Public Shared ReadOnly DrawingBrushColorKey As String = "DrawingBrushColor"

#End Region 'Const Key

    ''' <summary>
    ''' The event argument's PropertyName is always one of the *Key strings, not a member name of
    ''' this class.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Singleton"
    Private Shared _current As AppSettings = Nothing

    ''' <summary>
    ''' The instance is built on the first read of Current, and later reads return that same object.
    ''' </summary>
    Public Shared ReadOnly Property Current As AppSettings
        Get
            If _current Is Nothing Then
                ' Constructing the instance runs LoadSettings, which in turn creates
                ' SettingsStore2 and its file on first use.
                _current = New AppSettings
            End If

            Return _current
        End Get

    End Property
#End Region 'Singleton

#Region "Ctor"

    ''' <summary>
    ''' Kept private so Current is the only way to get an instance, and loading always happens
    ''' exactly once per instance.
    ''' </summary>
    Private Sub New()
        'Constructor
        LoadSettings()
    End Sub

#End Region 'Ctor

#Region "Method"

    Protected Sub RaisePropertyChanged(fieldName As String)
        ' PropertyChangedEvent is the hidden backing delegate; it is Nothing until something
        ' subscribes, so the event is skipped when no one is listening.
        If PropertyChangedEvent IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(fieldName))
        End If
    End Sub

#End Region 'Events

#Region "Method"


    ''' <summary>
    ''' load config
    ''' </summary>
    Public Sub LoadSettings()
        ' Each key follows the same pattern: read the stored text, and only assign when it is
        ' non-empty and parses, so missing or malformed values leave the field default in place.
        ' Assignments here raise PropertyChanged, but during construction nothing is subscribed
        ' yet.
        Dim value As String = String.Empty
        'Current Locale.
        value = SettingsStore2.GetInstance.GetSetting(LocaleKey)
        ' An empty stored locale never clears the current value; only non-empty text replaces it.
        If Not String.IsNullOrEmpty(value) Then
            Locale = value
        End If

        'default image type.
        value = SettingsStore2.GetInstance.GetSetting(ImagesDefaultExtensionKey)
        If Not String.IsNullOrEmpty(value) Then
            Images_DefaultExtension = value
        End If

        'Hide Mouse Cursor When Pen is Writing.
        value = SettingsStore2.GetInstance.GetSetting(HideCursorOnWritingKey)
        Dim bHideCursorOnWriting As Boolean
        ' Boolean.TryParse accepts "True" or "false" in any case, which matches the text VB
        ' produces when SaveSettings passes a Boolean to SetSetting.
        If Not String.IsNullOrEmpty(value) AndAlso Boolean.TryParse(value, bHideCursorOnWriting) Then
            HideCursorOnWriting = bHideCursorOnWriting
        End If

        'auto save enabled.
        value = SettingsStore2.GetInstance.GetSetting(AutoSaveIsEnabledKey)
        Dim bEnabled As Boolean
        If Not String.IsNullOrEmpty(value) AndAlso Boolean.TryParse(value, bEnabled) Then
            AutoSave_IsEnabled = bEnabled
        End If


        'auto save interval.
        value = SettingsStore2.GetInstance.GetSetting(AutoSaveIntervalKey)
        Dim nInterval As Integer
        ' The setter clamps the result, so a stored "0" or "-5" loads as 1, while "abc" fails to
        ' parse and keeps the default of 10.
        If Not String.IsNullOrEmpty(value) AndAlso Integer.TryParse(value, nInterval) Then
            AutoSave_Interval = nInterval
        End If

        'toolbar scale factor
        value = SettingsStore2.GetInstance.GetSetting(ViewToolbarScaleFactorKey)
        Dim dScaleFactor As Double
        ' Parsed with the invariant culture to match SaveSettings, so "1.5" reads back as 1.5 even
        ' where the system decimal separator is a comma.
        If Not String.IsNullOrEmpty(value) AndAlso Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, dScaleFactor) Then
            View_ToolbarScaleFactor = dScaleFactor
        End If

        'fine pen enabled
        value = SettingsStore2.GetInstance.GetSetting(FinePenEnabledKey)
        Dim bFinePenEnabled As Boolean
        If Not String.IsNullOrEmpty(value) AndAlso Boolean.TryParse(value, bFinePenEnabled) Then
            FinePenEnabled = bFinePenEnabled
        End If

        'palm recognition enabled
        value = SettingsStore2.GetInstance.GetSetting(PalmRecognitionKey)
        Dim oPalmRecognition As Activation.PalmRejectionMode
        ' Enum.TryParse accepts the member name that SaveSettings writes with ToString, and also
        ' accepts numeric text.
        If Not String.IsNullOrEmpty(value) AndAlso [Enum].TryParse(value, oPalmRecognition) Then
            PalmRecognition = oPalmRecognition
        End If

        'enable application auto update.
        value = SettingsStore2.GetInstance.GetSetting(AllowAutoUpdateKey)
        Dim bAllowAutoUpdate As Boolean
        If Not String.IsNullOrEmpty(value) AndAlso Boolean.TryParse(value, bAllowAutoUpdate) Then
            AllowAutoUpdate = bAllowAutoUpdate
        End If

        'Page default background
        value = SettingsStore2.GetInstance.GetSetting(AppSettings.PageDefaultBackgroundKey)
        If Not String.IsNullOrEmpty(value) Then
            Try
                ' Malformed JSON throws and is swallowed, so the default PaperBackground stays;
                ' the JSON text null deserializes to Nothing and does replace it.
                Page_DefaultBackground = JsonConvert.DeserializeObject(Of PaperBackground)(value)
            Catch
            End Try
        End If

        'Drawing Brush Default Color
        value = SettingsStore2.GetInstance.GetSetting(DrawingBrushColorKey)
        If Not String.IsNullOrEmpty(value) Then
            Try
                ' ConvertFromString returns Object and is converted implicitly to Color; text it
                ' cannot parse throws and is swallowed, so Silver stays.
                Drawing_Brush_Color = ColorConverter.ConvertFromString(value)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Commit config
    ''' </summary>
    Public Sub SaveSettings()
        'Current Locale.
        SettingsStore2.GetInstance.SetSetting(LocaleKey, Locale)

        'default image type
        SettingsStore2.GetInstance.SetSetting(ImagesDefaultExtensionKey, Images_DefaultExtension)

        ' SettingsStore2.SetSetting commits after every call, so one save writes the file eleven
        ' times. Booleans are converted to "True" or "False", which LoadSettings parses back.
        ' Cache_Path, Cache_MaxCapacity and AutoSave_WorkingBasePath are neither read nor written
        ' by this class.
        SettingsStore2.GetInstance.SetSetting(HideCursorOnWritingKey, HideCursorOnWriting)

        'Auto save enable.
        SettingsStore2.GetInstance.SetSetting(AutoSaveIsEnabledKey, AutoSave_IsEnabled)
        'Auto save interval.
        SettingsStore2.GetInstance.SetSetting(AutoSaveIntervalKey, AutoSave_Interval.ToString(CultureInfo.InvariantCulture))

        'toolbar scale factor
        SettingsStore2.GetInstance.SetSetting(ViewToolbarScaleFactorKey, View_ToolbarScaleFactor.ToString(CultureInfo.InvariantCulture))

        'fine pen enabled
        SettingsStore2.GetInstance.SetSetting(FinePenEnabledKey, FinePenEnabled)

        'PalmRecognition enabled.
        SettingsStore2.GetInstance.SetSetting(PalmRecognitionKey, PalmRecognition.ToString())

        'allow application auto update.
        SettingsStore2.GetInstance.SetSetting(AllowAutoUpdateKey, AllowAutoUpdate)

        'Page default background
        SettingsStore2.GetInstance.SetSetting(PageDefaultBackgroundKey, JsonConvert.SerializeObject(Page_DefaultBackground))

        'Drawing Brush Default Color
        SettingsStore2.GetInstance.SetSetting(DrawingBrushColorKey, Drawing_Brush_Color.ToString())
    End Sub

    ''' <summary>
    ''' Clean config
    ''' </summary>
    Public Sub RaiseAllPropertiesChanged()
        ' Only raises notifications for all fourteen keys, including the three that are never
        ' persisted; no value is changed or reset.
        RaisePropertyChanged(ImagesDefaultExtensionKey)
        RaisePropertyChanged(HideCursorOnWritingKey)
        RaisePropertyChanged(CachePathKey)
        RaisePropertyChanged(CacheMaxCapacityKey)
        RaisePropertyChanged(AutoSaveWorkingBasePathKey)
        RaisePropertyChanged(AutoSaveIsEnabledKey)
        RaisePropertyChanged(AutoSaveIntervalKey)
        RaisePropertyChanged(AllowAutoUpdateKey)
        RaisePropertyChanged(ViewToolbarScaleFactorKey)
        RaisePropertyChanged(FinePenEnabledKey)
        RaisePropertyChanged(PalmRecognitionKey)
        RaisePropertyChanged(PageDefaultBackgroundKey)
        RaisePropertyChanged(LocaleKey)
        RaisePropertyChanged(DrawingBrushColorKey)
    End Sub

#End Region 'Method

#Region "Props"

    ''' <summary>
    ''' default image type.
    ''' </summary>
    Private _imageType As String = "jpg"
    ''' <summary>
    ''' Default extension is "jpg" with no leading dot; the setter accepts any string, including
    ''' empty or Nothing.
    ''' </summary>
    Public Property Images_DefaultExtension() As String
        Get
            Return _imageType
        End Get
        Set(value As String)
            _imageType = value
            ' Raised even when the new value equals the old one; every setter in this class
            ' behaves the same way.
            RaisePropertyChanged(ImagesDefaultExtensionKey)
        End Set
    End Property

    ''' <summary>
    ''' Cache Path
    ''' </summary>
    Private _cachePath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "EvdeNex")
    ''' <summary>
    ''' Defaults to a subfolder of the current user's temp path; nothing here creates that folder.
    ''' </summary>
    Public Property Cache_Path As String
        Get
            Return _cachePath
        End Get
        Set(value As String)
            _cachePath = value
            RaisePropertyChanged(CachePathKey)
        End Set
    End Property

    ''' <summary>
    ''' Cache max capacity
    ''' </summary>
    Private _cacheMaxCapacity As Integer = 500
    ''' <summary>
    ''' Default of 500 with no range check; the unit is decided by whoever reads it.
    ''' </summary>
    Public Property Cache_MaxCapacity As Integer
        Get
            Return _cacheMaxCapacity
        End Get
        Set(value As Integer)
            _cacheMaxCapacity = value
            RaisePropertyChanged(CacheMaxCapacityKey)
        End Set
    End Property

    ''' <summary>
    ''' current working path.
    ''' </summary>
    Private _autoSaveWorkingBasePath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evdenex")
    ''' <summary>
    ''' Defaults under the per-user local application data path, unlike the settings file, which
    ''' lives in the machine-wide folder.
    ''' </summary>
    Public Property AutoSave_WorkingBasePath As String
        Get
            Return _autoSaveWorkingBasePath
        End Get
        Set(value As String)
            _autoSaveWorkingBasePath = value
            RaisePropertyChanged(AutoSaveWorkingBasePathKey)
        End Set
    End Property

    ''' <summary>
    ''' auto save is enabled
    ''' </summary>
    Private _autoSaveEnabled As Boolean = False
    Public Property AutoSave_IsEnabled() As Boolean
        Get
            Return _autoSaveEnabled
        End Get
        Set(value As Boolean)
            _autoSaveEnabled = value
            RaisePropertyChanged(AutoSaveIsEnabledKey)
        End Set
    End Property

    ''' <summary>
    ''' auto save interval
    ''' </summary>
    Private _autoSaveInterval As Integer = 10
    ''' <summary>
    ''' Starts at 10; the setter keeps the value at 1 or above.
    ''' </summary>
    Public Property AutoSave_Interval() As Integer
        Get
            Return _autoSaveInterval
        End Get
        Set(value As Integer)
            ' Math.Max enforces a floor of 1, so setting 0 or -3 stores 1 and setting 15 stores
            ' 15.
            _autoSaveInterval = System.Math.Max(1, value)
            RaisePropertyChanged(AutoSaveIntervalKey)

        End Set
    End Property

    ''' <summary>
    ''' Hide Mouse Cursor When Pen is Writing.
    ''' </summary>
    Private _hideCursorOnWriting As Boolean = False
    Public Property HideCursorOnWriting As Boolean
        Get
            Return _hideCursorOnWriting
        End Get
        Set(value As Boolean)
            _hideCursorOnWriting = value
            RaisePropertyChanged(HideCursorOnWritingKey)
        End Set
    End Property

    ''' <summary>
    ''' Toolbar Scale Factor.
    ''' </summary>
    Private _ToolbarScaleFactor As Double = 1.0
    ''' <summary>
    ''' Unlike the interval, this value has no clamp, so 0 or a negative factor is stored and saved
    ''' as given.
    ''' </summary>
    Public Property View_ToolbarScaleFactor() As Double
        Get
            Return _ToolbarScaleFactor
        End Get
        Set(value As Double)
            _ToolbarScaleFactor = value
            RaisePropertyChanged(ViewToolbarScaleFactorKey)
        End Set
    End Property

    ''' <summary>
    ''' FinePen Enabled:True or False
    ''' </summary>
    Private _finePenEnabled As Boolean = False
    Public Property FinePenEnabled As Boolean
        Get
            Return _finePenEnabled
        End Get
        Set(value As Boolean)
            _finePenEnabled = value
            RaisePropertyChanged(FinePenEnabledKey)
        End Set
    End Property

    ''' <summary>
    ''' PalmRecognition Enabled.
    ''' </summary>
    Private _palmRecognitionEnabled As Activation.PalmRejectionMode = Activation.PalmRejectionMode.Disable
    ''' <summary>
    ''' Defaults to PalmRejectionMode.Disable and is persisted by member name.
    ''' </summary>
    Public Property PalmRecognition As Activation.PalmRejectionMode
        Get
            Return _palmRecognitionEnabled
        End Get
        Set(value As Activation.PalmRejectionMode)
            _palmRecognitionEnabled = value
            RaisePropertyChanged(PalmRecognitionKey)
        End Set
    End Property

    ''' <summary>
    ''' Allow App AutoUpdate.
    ''' </summary>
    Private _allowAutoUpdate As Boolean = False
    Public Property AllowAutoUpdate As Boolean
        Get
            Return _allowAutoUpdate
        End Get
        Set(value As Boolean)
            _allowAutoUpdate = value
            RaisePropertyChanged(AllowAutoUpdateKey)
        End Set
    End Property

    ''' <summary>
    ''' Page default background.
    ''' </summary>
    Private _pageDefaultBackground As PaperBackground = New PaperBackground()
    ''' <summary>
    ''' Starts as a new PaperBackground; the setter accepts Nothing, which SaveSettings then writes
    ''' as the JSON text null.
    ''' </summary>
    Public Property Page_DefaultBackground As PaperBackground
        Get
            Return _pageDefaultBackground
        End Get
        Set(value As PaperBackground)
            _pageDefaultBackground = value
            RaisePropertyChanged(PageDefaultBackgroundKey)
        End Set
    End Property

    ''' <summary>
    ''' Current Locale
    ''' </summary>
    Private _locale As String = String.Empty
    ''' <summary>
    ''' Defaults to empty, and LoadSettings only ever replaces it with non-empty text.
    ''' </summary>
    Public Property Locale As String
        Get
            Return _locale
        End Get
        Set(value As String)
            _locale = value
            RaisePropertyChanged(LocaleKey)
        End Set
    End Property

    ''' <summary>
    ''' Default Drawing Brush Color.
    ''' </summary>
    Private _drawing_Brush_Color As Color = Colors.Silver
    ''' <summary>
    ''' Defaults to Silver; SaveSettings stores Color.ToString, which ColorConverter can read back.
    ''' </summary>
    Public Property Drawing_Brush_Color() As Color
        Get
            Return _drawing_Brush_Color
        End Get
        Set(value As Color)
            _drawing_Brush_Color = value
            RaisePropertyChanged(DrawingBrushColorKey)
        End Set
    End Property

#End Region 'Props

End Class 'AppSettings
