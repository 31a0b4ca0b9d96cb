Namespace Global.Evdenex.Ex
''' <summary>
''' The system DPI of the screen, and the factor from WPF units (1/96 inch) to device pixels.
''' </summary>
Public NotInheritable Class ScreenDPI
    Private Shared _x As Double
    Private Shared _y As Double

    Private Shared Sub Measure()
        If _x > 0 Then Return
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            _y = g.DpiY
            _x = g.DpiX
        End Using
    End Sub

    ''' <summary>Horizontal dots per inch, 96 at 100 %.</summary>
    Public Shared ReadOnly Property X As Double
        Get
            Measure()
            Return _x
        End Get
    End Property

    ''' <summary>Vertical dots per inch, 96 at 100 %.</summary>
    Public Shared ReadOnly Property Y As Double
        Get
            Measure()
            Return _y
        End Get
    End Property

    ''' <summary>Device pixels per WPF unit across: 1.5 at 144 DPI.</summary>
    Public Shared ReadOnly Property ScaleX As Double
        Get
            Return X / 96.0
        End Get
    End Property

    ''' <summary>Device pixels per WPF unit down.</summary>
    Public Shared ReadOnly Property ScaleY As Double
        Get
            Return Y / 96.0
        End Get
    End Property
End Class
End Namespace
