''' <summary>
''' What the program shows (MainController2.SetMode): HomeScreen the board window, the start value (0); CarbonPaper the
''' stroke toolbar over the desktop with the board hidden; Hidden neither. The callers' other names are these modes.
''' Board, Normal, Default and Cursor are the board: their callers rely on what only the switch to HomeScreen reads
''' (the page action, the suppressed capture) or on dual-screen pages of the board. Desktop, Floating, Presentation
''' and ScreenShot are the desktop with the stroke toolbar: set after another program or file is started, or read to
''' size pages by the stroke window's screen. NohingMode and Annotation (the slideshow annotation, which CommandDispatcher
''' leaves before it acts) are modes of their own that no case of the switch handles.
''' </summary>
Public Enum DisplayMode
    HomeScreen
    CarbonPaper
    Hidden
    NohingMode
    Annotation
    Board = HomeScreen
    Normal = HomeScreen
    [Default] = HomeScreen
    Cursor = HomeScreen
    Desktop = CarbonPaper
    Floating = CarbonPaper
    Presentation = CarbonPaper
    ScreenShot = CarbonPaper
End Enum
