' Shared WPF helpers for coordinate conversion, blocking Alt+F4, classifying files by extension, a
' tiled grid brush, application resources, opening a file through fallbacks, caching resized
' bitmaps and delayed actions. Each extension check lowercases the FileInfo extension and looks it
' up in a list of constants, and GetFileKind tries them in a fixed order. The three cache methods
' decode the whole image into memory and optionally rescale it. They then encode it with the
' source extension and return the path the cache manager gives back.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports Evdenex
Imports Evdenex.Ex.Extensions

Public NotInheritable Class UiHelpers
    ''' <summary>
    ''' Gives element's top-left corner in relativeTo's coordinates; TransformToVisual throws when the two visuals
    ''' share no ancestor.
    ''' </summary>
    Public Shared Function GetPositionRelativeTo(ByVal element As UIElement, ByVal relativeTo As Visual) As Point
        ' Transforming the origin gives the offset: an element 20 right of and 10 below
        ' relativeTo's corner yields (20, 10).
        Return element.TransformToVisual(relativeTo).Transform(New Point(0, 0))
    End Function

    Public Shared Sub DisableAltF4(win As Window)
        ' With Alt held, WPF reports F4 in SystemKey, not Key; marking the preview event handled
        ' stops the window from closing. Each call adds another handler.
        AddHandler win.PreviewKeyDown,
            Sub(s As Object, e As Input.KeyEventArgs)
                ' The mask test only requires Alt, so Ctrl+Alt+F4 is blocked too.
                If e.SystemKey = Key.F4 AndAlso (e.KeyboardDevice.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt Then
                    e.Handled = True
                End If
            End Sub
    End Sub

    Public Shared Function GetFileKind(sourcePath As String) As ResourceType
        ' The first matching check wins, and a path without a known extension gives Unkonwn.
        If (UiHelpers.IsImageFile(sourcePath)) Then
            Return ResourceType.Image
        ElseIf (UiHelpers.IsAudioFile(sourcePath)) Then
            Return ResourceType.Audio
        ElseIf (UiHelpers.IsVideoFile(sourcePath)) Then
            Return ResourceType.Video
        ElseIf (UiHelpers.IsPptFile(sourcePath)) Then
            Return ResourceType.PPT
        ElseIf (Path.GetExtension(sourcePath).ToLower() = ".dcg") Then
            Return ResourceType.ClassGame
        ElseIf (Path.GetExtension(sourcePath).ToLower() = ".dcmp") Then
            Return ResourceType.MindMap
        ElseIf (Path.GetExtension(sourcePath).ToLower() = ".cbf") Then
            Return ResourceType.CBF
        Else
            Return ResourceType.Unkonwn
        End If
    End Function

    ''' <summary>
    ''' 是否是图片类型
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Public Shared Function IsImageFile(sourcePath As String) As Boolean
        ' FileInfo only parses the path, so the file need not exist; Extension keeps the dot, e.g.
        ' a.b.PNG gives .PNG, then .png.
        Dim file As New FileInfo(sourcePath)
        Dim oImgLst As New ArrayList(New String() {Board.Core.ConstValue.JPG, Board.Core.ConstValue.PNG,
                                                    Board.Core.ConstValue.BMP, Board.Core.ConstValue.XIAOTIE,
                                                    Board.Core.ConstValue.SVG})
        ' ArrayList.Contains compares strings case-sensitively, so a match depends on the
        ' lowercasing and on the constants being lowercase with a leading dot.
        Return oImgLst.Contains(file.Extension.ToLower())
    End Function

    ''' <summary>
    ''' 是否是音频
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Public Shared Function IsAudioFile(sourcePath As String) As Boolean
        Dim file As New FileInfo(sourcePath)
        Dim oAudioLst As New ArrayList(New String() {Board.Core.ConstValue.MP3, Board.Core.ConstValue.WAV, Board.Core.ConstValue.WMA})
        Return oAudioLst.Contains(file.Extension.ToLower())
    End Function


    ''' <summary>
    ''' 是否是视频
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Public Shared Function IsVideoFile(sourcePath As String) As Boolean
        Dim file As New FileInfo(sourcePath)
        Dim oVideoLst As New ArrayList(New String() {Board.Core.ConstValue.MP4, Board.Core.ConstValue.AVI, Board.Core.ConstValue.WMV, Board.Core.ConstValue.FLV, Board.Core.ConstValue.MKV,
                                                     Board.Core.ConstValue.MPEG, Board.Core.ConstValue.MPG, Board.Core.ConstValue.TS, Board.Core.ConstValue.RMVB})
        Return oVideoLst.Contains(file.Extension.ToLower())
    End Function

    ''' <summary>
    ''' 是否是PPT
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Public Shared Function IsPptFile(sourcePath As String) As Boolean
        Dim file As New FileInfo(sourcePath)
        Dim oPPTLst As New ArrayList(New String() {Board.Core.ConstValue.PPT, Board.Core.ConstValue.PPTX})
        Return oPPTLst.Contains(file.Extension.ToLower())
    End Function

    ''' <summary>
    ''' size is the side of one tile in device-independent units; absolute viewport units keep the
    ''' tiles that size whatever area is painted, and Uniform keeps the image's aspect inside each
    ''' tile.
    ''' </summary>
    Public Shared Function CreateTileBrush(size As Double) As ImageBrush
        Dim bitmap As New System.Windows.Media.Imaging.BitmapImage()
        ' The image comes from the application's own resources through a pack URI and is read
        ' afresh on each call.
        Using stream = Application.GetResourceStream(New Uri("pack://application:,,,/Theme/Default/Img/grid/1.jpg", UriKind.RelativeOrAbsolute)).Stream
            bitmap = Evdenex.Ex.Extensions.BitmapSourceExtension.FromStream(stream)
            bitmap.Freeze()
        End Using
        Dim brush As New ImageBrush(bitmap)
        brush.TileMode = TileMode.Tile
        brush.Stretch = Stretch.Uniform
        brush.Viewport = New Rect(0, 0, size, size)
        brush.ViewportUnits = BrushMappingMode.Absolute
        brush.AlignmentX = AlignmentX.Left
        brush.AlignmentY = AlignmentY.Top
        brush.Freeze()
        Return brush
    End Function

    ''' <summary>
    ''' 在Application.Current.Resources中查找指定资源
    ''' </summary>
    ''' <param name="resourceKey"></param>
    ''' <returns></returns>
    Friend Shared Function GetResourceString(resourceKey As String) As String
        ' Returns ToString of whatever is stored, so a non-string resource yields its own text; an
        ' empty result can mean no application, a missing key or an empty value.
        If Not Application.Current Is Nothing AndAlso Application.Current.Resources.Contains(resourceKey) Then
            Return Application.Current.Resources(resourceKey).ToString()
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' 替换在Application.Current.Resources中查找指定资源
    ''' </summary>
    ''' <param name="resourceKey"></param>
    ''' <param name="newValue"></param>
    Friend Shared Sub SetResourceValue(resourceKey As Object, newValue As Object)
        ' Only existing keys are replaced; a missing key is ignored, never added. DynamicResource
        ' references follow the new value.
        If Not Application.Current Is Nothing AndAlso Application.Current.Resources.Contains(resourceKey) Then
            Application.Current.Resources(resourceKey) = newValue
        End If
    End Sub

    ''' <summary>
    ''' 根据路径打开程序
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <returns></returns>
    Friend Shared Function OpenFile(filePath As String) As Boolean
        ' Three attempts in order: open by file association, then the program in the PowerPoint
        ' file-type command, then Explorer. The first that launches without an error returns True.
        Try
            Process.Start(filePath)
            Return True
        Catch

        End Try
        Try
            ' Reads the default value of the pptFile open command and takes its first quoted part;
            ' for "C:\P\show.exe" "%1" that is C:\P\show.exe, started with the quoted file path.
            Dim sAppName = Registry.ClassesRoot.OpenSubKey("pptFile\Shell\Open\Command").GetValue(String.Empty).ToString()
            Dim oRegex = New Regex("""([^""]+)""")
            Dim oMatchs = oRegex.Matches(sAppName)
            ' With no quoted part the code falls through to Explorer; a missing key throws and is
            ' caught, with the same result.
            If oMatchs.Count > 0 Then
                Process.[Start](oMatchs(0).Groups(1).Value, """" & filePath & """")
                Return True
            End If
        Catch

        End Try
        Try
            Process.Start("explorer.exe", """" & filePath & """")
            Return True
        Catch

        End Try
        ' Reached only when all three launches threw; True means a process started, not that the
        ' file opened.
        Return False
    End Function

    ''' <summary>
    ''' 缩放图片
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <param name="width"></param>
    ''' <param name="height"></param>
    ''' <returns></returns>
    Friend Shared Function LoadBitmapResized(sourcePath As String, width As Integer, height As Integer) As System.Windows.Media.Imaging.BitmapSource
        Dim oBitmapImage = New System.Windows.Media.Imaging.BitmapImage()
        oBitmapImage.BeginInit()
        ' OnLoad decodes the whole file during EndInit so the file is not held open; colour
        ' profiles are skipped when decoding.
        oBitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        oBitmapImage.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile
        oBitmapImage.UriSource = New Uri(sourcePath, UriKind.RelativeOrAbsolute)
        oBitmapImage.EndInit()
        Dim oScale As Double = 1.0
        ' Width and height each set the scale from the matching pixel size, and height wins when
        ' both are positive: 800x600 with width 200 and height 100 gives 0.25, then 100/600 ≈
        ' 0.167.
        If width > 0 Then
            oScale = CDbl(width) / CDbl(oBitmapImage.PixelWidth)
        End If
        If height > 0 Then
            oScale = CDbl(height) / CDbl(oBitmapImage.PixelHeight)
        End If
        ' Non-positive arguments keep the scale at 1.0, and so does a target equal to the pixel
        ' size; in both cases the loaded image is returned unscaled.
        If oScale <> 1.0 Then
            Return oBitmapImage.FastResize(oScale)
        End If
        Return oBitmapImage
    End Function

    ''' <summary>
    ''' 视频、音频生成缩略图
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Friend Shared Function CacheImageFile(sourcePath As String) As String
        Dim oExtension As String = Path.GetExtension(sourcePath)
        ' Passing -1, -1 disables scaling, so the image is cached at its full pixel size, encoded
        ' with the source extension as written.
        Dim oBitmap As System.Windows.Media.Imaging.BitmapSource = UiHelpers.LoadBitmapResized(sourcePath, -1, -1)
        Dim oBuffer As Byte() = oBitmap.ToBytes(oExtension)
        Return Evdenex.Ex.CacheFilesManager.SaveFileWithHashName(oBuffer, AppState.CacheFiles.CacheFolder, oExtension)
    End Function

    ''' <summary>
    ''' 图片生成缩略图
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Friend Shared Function CacheResizedImage(sourcePath As String) As String
        Dim oExtension As String = Path.GetExtension(sourcePath)
        Dim oBitmapImage = New System.Windows.Media.Imaging.BitmapImage()
        oBitmapImage.BeginInit()
        oBitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        oBitmapImage.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile
        oBitmapImage.UriSource = New Uri(sourcePath, UriKind.RelativeOrAbsolute)
        oBitmapImage.EndInit()
        Dim oBitmap As System.Windows.Media.Imaging.BitmapSource = oBitmapImage
        ' Width is in device-independent units and equals PixelWidth only at 96 DPI; e.g. 1000 px
        ' at 192 DPI has Width 500, so the image goes to CreateResizedImage at its pixel size.
        If oBitmapImage.PixelWidth <> oBitmapImage.Width Then
            oBitmap = oBitmapImage.CreateResizedImage(oBitmapImage.PixelWidth, oBitmapImage.PixelHeight)
        End If
        Dim oBuffer As Byte() = oBitmap.ToBytes(oExtension)
        oBitmap = Nothing
        oBitmapImage = Nothing
        Return Evdenex.Ex.CacheFilesManager.SaveFileWithHashName(oBuffer, AppState.CacheFiles.CacheFolder, oExtension)
    End Function

    ''' <summary>
    ''' ppt生成缩略图
    ''' </summary>
    ''' <param name="sourcePath"></param>
    ''' <returns></returns>
    Friend Shared Function CacheScaledImage(sourcePath As String) As String
        Dim oExtension As String = Path.GetExtension(sourcePath)
        ' The check is on the lowercased extension: .xtb files skip decoding and are handed by
        ' path to the cache manager.
        If (oExtension.ToLower() = ".xtb") Then
            Return Evdenex.Ex.CacheFilesManager.SaveFileWithHashName(sourcePath, AppState.CacheFiles.CacheFolder, oExtension)
        End If
        Dim oBitmapImage = New System.Windows.Media.Imaging.BitmapImage()
        oBitmapImage.BeginInit()
        oBitmapImage.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        oBitmapImage.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreColorProfile
        oBitmapImage.UriSource = New Uri(sourcePath, UriKind.RelativeOrAbsolute)
        oBitmapImage.EndInit()
        Dim oBitmap As System.Windows.Media.Imaging.BitmapSource = oBitmapImage
        ' Images above 3840x2160 in either direction are scaled to fit inside it with the aspect
        ' ratio kept.
        Dim oMax As Size = New Size(3840, 2160)
        Dim width As Integer = oBitmapImage.PixelWidth
        Dim height As Integer = oBitmapImage.PixelHeight
        If (oBitmapImage.PixelWidth > oMax.Width OrElse oBitmapImage.PixelHeight > oMax.Height) Then
            Dim oMaxSizeScall As Double = oMax.Width / oMax.Height
            Dim oSourceScall As Double = oBitmapImage.PixelWidth / oBitmapImage.PixelHeight
            ' A ratio wider than 16:9 makes width the limit: 5000x2000 has ratio 2.5, giving
            ' 3840x1536; 3000x3000 has ratio 1, giving 2160x2160.
            If oMaxSizeScall < oSourceScall Then
                width = CInt(oMax.Width)
                height = CInt(oMax.Width / oSourceScall)
            Else
                height = CInt(oMax.Height)
                width = CInt(oMax.Height * oSourceScall)
            End If
            oBitmap = oBitmapImage.CreateResizedImage(width, height)
        ElseIf oBitmapImage.PixelWidth <> oBitmapImage.Width Then
            oBitmap = oBitmapImage.CreateResizedImage(oBitmapImage.PixelWidth, oBitmapImage.PixelHeight)
        End If
        Dim oBuffer As Byte() = oBitmap.ToBytes(oExtension)
        oBitmap = Nothing
        oBitmapImage = Nothing
        Return Evdenex.Ex.CacheFilesManager.SaveFileWithHashName(oBuffer, AppState.CacheFiles.CacheFolder, oExtension)
    End Function

    Public Shared Sub RunDelayed(ms As Integer, act As System.Action)
        ' Sleeps on a thread-pool task, then runs act in a continuation, also on the pool, so act
        ' must go through the Dispatcher before touching UI elements. The continuation runs
        ' whatever the sleep's outcome, and exceptions from act stay in a discarded task.
        Task.Factory.StartNew(Sub() System.Threading.Thread.Sleep(ms)).ContinueWith(Sub(t) act())
    End Sub

End Class
