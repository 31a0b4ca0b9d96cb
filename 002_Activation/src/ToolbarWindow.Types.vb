Partial Public Class ToolbarWindow

    ''' <summary>
    ''' The style of the board window (SetWindowMode): FullScreen an opaque white window in the taskbar, Widget a
    ''' transparent topmost one. MainController2 names them after the pages they serve: HomeScreen is FullScreen,
    ''' and OfficeAnnotation, for pages with a Normal or ExtendNormalLine background, is Widget.
    ''' </summary>
    Friend Enum WindowMode
        FullScreen
        Widget
        HomeScreen = FullScreen
        OfficeAnnotation = Widget
    End Enum

End Class
