Imports System.Windows
Imports System.Windows.Interop
Imports Forms = System.Windows.Forms
Namespace Global.Evdenex.Ex
''' <summary>
''' A monitor, with its bounds in WPF units (device pixels divided by the system DPI scale).
''' </summary>
Public NotInheritable Class WpfScreen
    Private ReadOnly _screen As Forms.Screen

    Private Sub New(screen As Forms.Screen)
        _screen = screen
    End Sub

    Public Shared Function AllScreens() As List(Of WpfScreen)
        Return Forms.Screen.AllScreens.Select(Function(s) New WpfScreen(s)).ToList()
    End Function

    Public Shared ReadOnly Property Primary As WpfScreen
        Get
            Return New WpfScreen(Forms.Screen.PrimaryScreen)
        End Get
    End Property

    ''' <summary>
    ''' The monitor that holds most of the window (a window not shown yet gets its handle here, where it will show).
    ''' </summary>
    Public Shared Function GetScreenFrom(window As Window) As WpfScreen
        Return New WpfScreen(Forms.Screen.FromHandle(New WindowInteropHelper(window).EnsureHandle()))
    End Function

    ''' <summary>
    ''' The monitor at a point in screen (device pixel) coordinates, as PointToScreen gives them.
    ''' </summary>
    Public Shared Function GetScreenFrom(point As Point) As WpfScreen
        Return New WpfScreen(Forms.Screen.FromPoint(New System.Drawing.Point(CInt(point.X), CInt(point.Y))))
    End Function

    Public Shared ReadOnly Property ScaleX As Double
        Get
            Return ScreenDPI.ScaleX
        End Get
    End Property

    Public Shared ReadOnly Property ScaleY As Double
        Get
            Return ScreenDPI.ScaleY
        End Get
    End Property

    Public ReadOnly Property IsPrimary As Boolean
        Get
            Return _screen.Primary
        End Get
    End Property

    ''' <summary>
    ''' The monitor's bounds in WPF units: 1920x1080 pixels at 150 % give 1280x720.
    ''' </summary>
    Public ReadOnly Property VirtualDeviceBounds As Rect
        Get
            Dim b As System.Drawing.Rectangle = _screen.Bounds
            Return New Rect(b.X / ScaleX, b.Y / ScaleY, b.Width / ScaleX, b.Height / ScaleY)
        End Get
    End Property
End Class
End Namespace
