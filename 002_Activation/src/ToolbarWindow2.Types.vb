Partial Public NotInheritable Class ToolbarWindow2

    ''' <summary>
    ''' What the stroke toolbar asks of MainController2 through StateChanged. Scratch (ShowBoard: the board button, a
    ''' click on the toolbar, dropped files), Whiteboard and Screen open the board with the page that PageAction names;
    ''' Close (CloseToolbar) hides the toolbar; Exit (ExitApp) ends the program. ShowSettings and Minimize are raised by
    ''' the toolbar, and MainController2 has no case for them.
    ''' </summary>
    Friend Enum ToolbarAction
        Scratch
        Whiteboard
        Screen
        Close
        [Exit]
        ShowSettings
        Minimize
        ShowBoard = Scratch
        CloseToolbar = Close
        ExitApp = [Exit]
    End Enum

    ''' <summary>
    ''' The nCmdShow values of the Win32 ShowWindow call; the program passes these two.
    ''' </summary>
    Friend Enum ShowCommand
        Hide = 0
        ShowNormal = 1
    End Enum

End Class
