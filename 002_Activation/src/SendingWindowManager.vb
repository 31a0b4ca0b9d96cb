' Opens the modal sending dialog either for the board's current page or for a given file. One
' lazily created instance owns a single AppController that is handed to every dialog it opens.
' SendingWindow renders every board paper to a JPG in the cache folder and lists the JPG files of
' a folder named in an INI file. It then picks which item to preselect and shows the dialog owned
' by the main window; a True result triggers a notification.
Imports System.IO
Imports System.Windows
Imports Evdenex.Board.Core
Imports Evdenex.Extend.BBT
Imports Evdenex.Extend.BBT.Model

Friend NotInheritable Class SendingWindowManager
    Private Shared _Instance As SendingWindowManager
    Private _AppController As Evdenex.Extend.BBT.Controller.AppController
    Private Sub New()
        _AppController = New Evdenex.Extend.BBT.Controller.AppController()
    End Sub
    ''' <summary>
    ''' Created on the first call and reused afterwards; the private constructor makes this the only
    ''' way to get an instance.
    ''' </summary>
    Public Shared Function GetInstance() As SendingWindowManager
        If (_Instance Is Nothing) Then

            _Instance = New SendingWindowManager()
        End If
        Return _Instance
    End Function
    Public Function GetAppController() As Evdenex.Extend.BBT.Controller.AppController
        Return _AppController
    End Function

    Public Sub SendCurrentPage()
        SendingWindow(SendingKind.Board, String.Empty)
    End Sub

    Public Sub SendFile(thumbnailPath As String)
        SendingWindow(SendingKind.Book, thumbnailPath)
    End Sub

    ''' <summary>
    ''' 投屏
    ''' </summary>
    Private Sub SendingWindow(kind As SendingKind, thumbnailPath As String)
        Try
            ' Stays -1, meaning no preselection, for a blank Book path, a failed folder listing or
            ' a path that matches no listed file.
            Dim selectIndex As Integer = -1
            Dim oBoradPaperCount As Integer = Activation.MainViewModel.Current.IDrawBoard.DrawingPapers.PaperCount
            Dim thumbnails As New List(Of String)() ' 待投缩略图
            Dim oStudentThumbnails As String() = Nothing  '学生端缩略图
            For Index As Integer = 0 To oBoradPaperCount - 1
                Dim drawingPaper = Activation.MainViewModel.Current.IDrawBoard.DrawingPapers.GetPaper(Index)
                ' Each paper becomes JPG bytes written to the cache folder; paths are added in
                ' paper order, so position i is paper i.
                Dim thumbnailTemplPath As String = Evdenex.Ex.CacheFilesManager.SaveFileWithHashName(drawingPaper.ToBitmapByteArray(ConstValue.JPG), AppState.CacheFiles.CacheFolder, ConstValue.JPG)
                thumbnails.Add(thumbnailTemplPath)
            Next
            ' Errors reading the setting or listing the folder are swallowed, leaving
            ' oStudentThumbnails as Nothing, so nothing of it is preselected; My Documents is
            ' passed as the fallback folder value.
            Try
                Dim oSendFolder As String = Evdenex.Ex.INI.GetStringValue(Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), ConstValue.EVDENEX_PARENT_FOLDER), ConstValue.EVDENEX_INI_FILE, ConstValue.EVDENEX_INI_MEMBER_SELECT, System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments))
                oStudentThumbnails = Directory.GetFiles(oSendFolder, "*" & ConstValue.JPG)
            Catch
            End Try
            If kind = SendingKind.Board Then
                ' For Board the index points into the rendered papers; for Book it points into the
                ' listed folder files.
                selectIndex = Activation.MainViewModel.Current.IDrawBoard.DrawingPapers.SelectedIndex
            ElseIf kind = SendingKind.Book AndAlso Not String.IsNullOrWhiteSpace(thumbnailPath) AndAlso oStudentThumbnails IsNot Nothing Then
                Dim AddIndex As Integer
                For AddIndex = 0 To oStudentThumbnails.Length - 1
                    ' A case-insensitive full-path match, so C:\A\p.JPG matches c:\a\P.jpg; the
                    ' first match wins.
                    If (String.Compare(oStudentThumbnails(AddIndex), thumbnailPath, True) = 0) Then
                        selectIndex = AddIndex
                        Exit For
                    End If
                Next
            End If
            Dim oSend = New Evdenex.Extend.BBT.View.SendingWindow(_AppController, kind, thumbnails.ToArray(), oStudentThumbnails, selectIndex)
            AddHandler oSend.SpecialAction,
                  Sub(s)
                      ' The callback is invoked at once, so switching mode and running the paste
                      ' action happen inside the event, in that order.
                      Dim oAction As Callback = Sub()
                                                   MainController2.GetInstance().SetMode(DisplayMode.NohingMode)
                                                   Activation.MainViewModel.Current.ExecuteToolCommand(ActionNumberSpace.AutoPasteSendFileAction, Rect.Empty)
                                               End Sub
                      oAction.Invoke()
                  End Sub
            oSend.Owner = MainController2.GetInstance().GetMainWindow()
            Dim oResult = oSend.ShowDialog()
            ' ShowDialog returns a nullable Boolean; only True passes, not False or Nothing.
            If oResult = True Then
                MainController2.GetInstance().NotifyWithKind(PenMode.NohingMode, String.Empty, WPFGrowlNotification.NotificationKind.Information)
            End If
        Catch ex As Exception
            ' A failure while rendering, building or showing the dialog is shown as a message.
            MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
        End Try
    End Sub
End Class
