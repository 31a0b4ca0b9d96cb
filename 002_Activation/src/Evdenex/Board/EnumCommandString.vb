' Gives each board command a fixed integer code as an Integer-backed enum.
Imports Activation
Namespace Global.Evdenex.Board
Friend Enum EnumCommandString As Integer
    Calibration = 1
    FlowMode = 2
    Page_Add = 3
    Page_Prev = 4
    Page_Next = 5
    Pen_Blue = 6
    Pen_Red = 7
    Pen_Black = 8
    Pen_NeroPen = 9
    Pen_IntelPen = 10
    Pen_Eraser = 11
    Edit_Undo = 12
    ClearPage = 13
    Draw_Text = 14
    ScreenRecorder = 15

    ''' <summary>
    ''' Numbering runs on without gaps from 1 through 51; the blank lines only group entries.
    ''' </summary>
    Insert = 16
    ScreenShot = 17
    Bg_Transparent = 18
    File_Export = 19
    WebCam = 20
    ResourceCenter = 21
    SearchLight = 22
    MaskLayer = 23
    Magnifier = 24
    SoftKeyboard = 25
    StraightEdge = 26

    Hand = 27
    AnnotationMode = 28
    File_Open = 29
    File_Save = 30
    File_Exit = 31
    Edit_Copy = 32
    Edit_Paste = 33
    Edit_Delete = 34
    Selector = 35

    Size_S = 36
    Size_M = 37
    Size_L = 38
    FlowWindow = 39

    HideWindow = 40
    ShowWindow = 41
    Draw_Line = 42
    Draw_Fill = 43
    Calculator = 44
    TimingDevice = 45

    Explorer = 46
    Pages = 47
    PasteText = 48
    ScreenLock = 49
    InstantAnnotate = 50
    InsideOut = 51


    ''' <summary>
    ''' Starts a separate range at 100, apart from the 1 to 51 block.
    ''' </summary>
    MultiTouch = 100
    HandUp = 101

    ''' <summary>
    ''' In decimal &amp;H43F is 1087 and &amp;H439 is 1081, so Release sorts below Down.
    ''' </summary>
    Button2_Down = &H43F
    Button2_Release = &H439
End Enum
End Namespace
