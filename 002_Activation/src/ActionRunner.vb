Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Interop
Imports Evdenex.Board
Imports Evdenex.DrawingInterface
Imports Newtonsoft.Json

''' <summary>
''' Runs the board's numbered commands (Evdenex.Board.EnumCommandString) and the commands that other programs send.
''' Once started it takes WM_COPYDATA (COPYDATASTRUCT) at the key-input window: a number in dwData runs through Execute,
''' UTF-8 text in lpData through ShowExe. ShowExe takes a command as text: the path of a board file, also in the "/s/"
''' + Base64 (UTF-8) form in which a second start of the program forwards one, or a board command as a JSON object
''' (CommandPayload) for CommandDispatcher.
''' </summary>
Friend NotInheritable Class ActionRunner
    Private Const WM_COPYDATA As Integer = &H4A
    Private Const ForwardedFilePrefix As String = "/s/"

    Private Shared ReadOnly Instance As New ActionRunner()
    Private source As HwndSource
    Private runningCommands As Integer = 0

    Private Sub New()
    End Sub

    Public Shared Function GetInstance() As ActionRunner
        Return Instance
    End Function

    ''' <summary>
    ''' Starts taking commands at the key-input window (MainController2.GetKeyInputWindow), which lives as long as the
    ''' program.
    ''' </summary>
    Public Sub Start()
        source = HwndSource.FromHwnd(New WindowInteropHelper(MainController2.GetInstance().GetKeyInputWindow()).EnsureHandle())
        source.AddHook(AddressOf WndProc)
    End Sub

    ''' <summary>
    ''' The command runs before the message returns, while the sender still waits in SendMessage and lpData is valid.
    ''' </summary>
    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg <> WM_COPYDATA Then Return IntPtr.Zero
        Dim data As COPYDATASTRUCT = CType(Marshal.PtrToStructure(lParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
        If data.dwData <> IntPtr.Zero Then
            Execute(data.dwData.ToInt32())
        End If
        If data.cbData > 0 Then
            Dim text(data.cbData - 1) As Byte
            Marshal.Copy(data.lpData, text, 0, data.cbData)
            ShowExe(Encoding.UTF8.GetString(text).TrimEnd(ChrW(0)), True)
        End If
        handled = True
        Return New IntPtr(1)
    End Function

    ''' <summary>
    ''' Runs a command given as text. A board file (an existing file with the board's extension, AppState.DefaultPath,
    ''' the files a second start forwards) is opened, and with show the board is brought forward first without the
    ''' capture page of that switch; a JSON object goes to CommandDispatcher. Other text does nothing.
    ''' </summary>
    Public Sub ShowExe(command As String, show As Boolean)
        runningCommands += 1
        Try
            If command.StartsWith(ForwardedFilePrefix) Then
                command = Encoding.UTF8.GetString(Convert.FromBase64String(command.Substring(ForwardedFilePrefix.Length)))
            End If
            If command.EndsWith(AppState.DefaultPath) AndAlso File.Exists(command) Then
                If show Then
                    MainController2.GetInstance().SetSuppressed(True)
                    MainController2.GetInstance().SetMode(DisplayMode.HomeScreen)
                    MainController2.GetInstance().SetSuppressed(False)
                End If
                MainViewModel.Current.FileOpen(command, Nothing)
            ElseIf command.TrimStart().StartsWith("{") Then
                CommandDispatcher.HandleBoardCommand(JsonConvert.DeserializeObject(Of CommandPayload)(command))
            End If
        Finally
            runningCommands -= 1
        End Try
    End Sub

    ''' <summary>
    ''' Runs an EnumCommandString command: ClearPage clears the page, ShowWindow shows the board, MultiTouch starts a
    ''' palm erase (the eraser, keeping multi-touch) and HandUp ends it (back to the tool before). Other numbers do
    ''' nothing.
    ''' </summary>
    Public Sub Execute(command As Integer)
        runningCommands += 1
        Try
            Select Case CType(command, EnumCommandString)
                Case EnumCommandString.ClearPage
                    If MainViewModel.Current.EditClearCommand.CanExecute(Nothing) Then
                        MainViewModel.Current.EditClearCommand.Execute(Nothing)
                    End If
                Case EnumCommandString.ShowWindow
                    MainController2.GetInstance().SetMode(DisplayMode.HomeScreen)
                Case EnumCommandString.MultiTouch
                    MainViewModel.Current.SetDrawingTool(ToolType.Eraser, False)
                    MainViewModel.Current.IDrawBoard.IsMultiTouching = True
                Case EnumCommandString.HandUp
                    AppState.PalmEraseState = EraseState.None
                    MainViewModel.Current.SetPrevTool()
                    MainViewModel.Current.IDrawBoard.IsMultiTouching = False
            End Select
        Finally
            runningCommands -= 1
        End Try
    End Sub

    ''' <summary>
    ''' Tells the plug-ins that the numbered one opens or closes. No plug-in is part of this program (see
    ''' MainController2.Placeholder), so there is none to tell.
    ''' </summary>
    Public Sub NoticePluginOpenOrClose(plugin As Integer)
    End Sub

    ''' <summary>
    ''' True while a command runs here: ConfirmUnsavedThen then goes on without its prompt, since a program that sent
    ''' the command waits in SendMessage until it has run.
    ''' </summary>
    Public Function IsRunningCommand() As Boolean
        Return runningCommands > 0
    End Function

    ''' <summary>
    ''' Whether the tool writes ink: the pen and the pen types the toolbar shows on its pen button (Brush through
    ''' Icaros_Lineament, PageToolbar.RefreshToolStates).
    ''' </summary>
    Public Shared Function CanEnterDraw(tool As ToolType) As Boolean
        Return tool = ToolType.Pen OrElse (tool >= ToolType.Brush AndAlso tool <= ToolType.Icaros_Lineament)
    End Function
End Class
