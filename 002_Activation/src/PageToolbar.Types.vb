Partial Public NotInheritable Class PageToolbar

    ''' <summary>
    ''' The screen edge the toolbar sits at (SnapToEdge, DockToEdge), or is pushed past and hidden behind
    ''' (HiddenLeft, HiddenRight); the board window lays its panels out by it (ToolbarWindow.ApplyPanelLayout).
    ''' </summary>
    Public Enum DockSide
        Left
        Top
        Right
        Bottom
        HiddenLeft
        HiddenRight
    End Enum

End Class
