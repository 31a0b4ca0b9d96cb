' Lets the user pick a paper background: a colour from a standard palette, an image with a
' placement mode, or none, previewed on a canvas sized to the application window. Every choice
' writes into the one PaperBackground held in mBackground. Each handler (placement combo, browse
' button, colour list) updates that object and then calls SetBackground, which rebuilds the
' preview brush from it. ApplyBackground loads an existing setting into the same object, and
' Background returns it to callers.
Imports Evdenex.DrawingInterface
Imports Evdenex.Controls.ColorPicker2
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Partial Public NotInheritable Class PaperBackgroundPicker
    Inherits UserControl
#Region "Fields"

    ''' <summary>
    ''' 选择的图片 的路径
    ''' </summary>
    Private pickImageUri As String

    ''' <summary>
    ''' 颜色
    ''' </summary>
    Private pickedColor As Color

    ''' <summary>
    ''' 当前背景设置
    ''' </summary>
    Private mBackground As New PaperBackground()

    ''' <summary>
    ''' 作品箱子目录
    ''' </summary>
    Private urlPaperCase As String

    Public Sub New()
        ' This runs before InitializeComponent, so the browse dialog starts from the user's
        ' documents folder unless InitialDirectory is set later.
        InitialDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        ' 该调用是设计器所必需的。
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitPicturePositions()
    End Sub
#End Region

    Friend Shadows Function Background() As PaperBackground
        Return mBackground
    End Function

    ''' <summary>
    ''' Copies only what the incoming type uses. Colour types take the colour string and clear the
    ''' image data, and picture types take the image URI and placement. Opacity and type are copied
    ''' for every value.
    ''' </summary>
    Friend Sub ApplyBackground(ByVal value As PaperBackground)
        Select Case value.Type
            Case BgType.none, BgType.darkColor, BgType.color
                mBackground.ColorString = value.ColorString
                mBackground.ImageBase64String = String.Empty
            Case BgType.picture, BgType.pictureTile
                mBackground.ImageURIString = value.ImageURIString
                mBackground.PicturePosition = value.PicturePosition
        End Select
        mBackground.Opacity = value.Opacity
        mBackground.Type = value.Type

        '设置图片放置位置
        PositionCombo.SelectedIndex = CInt(mBackground.PicturePosition)
        ' Setting SelectedIndex just above casts the placement to an index, which only matches if
        ' the enum values run 0, 1, 2… in GetNames order. Setting the index also raises
        ' SelectionChanged when it changes, and this call covers the case where it does not.
        SetBackground()

    End Sub

    Friend Function InitialDirectory() As String
        Return urlPaperCase
    End Function

    Friend Sub InitialDirectory(ByVal value As String)
        urlPaperCase = value
    End Sub

    ''' <summary>
    ''' 初始化图片放置位置
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitPicturePositions()
        ' Builds one combo item per PicturePositionEnum name, pairing an /Images/<name>.png
        ' thumbnail with a caption. The item's Tag keeps the enum value, which the selection
        ' handler reads back.
        Dim names As String() = [Enum].GetNames(GetType(PicturePositionEnum))
        For i As Integer = 0 To names.Count - 1
            Dim cover As BitmapSource = UiHelpers.LoadBitmapResized(String.Format("/Images/{0}.png", names(i)), -1, -1)
            ' A frozen bitmap is read-only and can be shared without copying.
            cover.Freeze()
            Dim image = New Controls.Image()
            image.Source = cover
            image.Width = 70

            Dim caption = New Label()
            ' Names matched in the Select Case below take their caption from the resource with the
            ' same key; any other name keeps this plain text.
            caption.Content = names(i)

            Dim pos As PicturePositionEnum = CType(CInt(System.Enum.Parse(GetType(PicturePositionEnum), names(i))), PicturePositionEnum)

            Select Case pos
                Case PicturePositionEnum.Center
                    caption.SetResourceReference(ContentControl.ContentProperty, "Center")
                Case PicturePositionEnum.Fit
                    caption.SetResourceReference(ContentControl.ContentProperty, "Fit")
                Case PicturePositionEnum.Tile
                    caption.SetResourceReference(ContentControl.ContentProperty, "Tile")
                Case PicturePositionEnum.Uniform
                    caption.SetResourceReference(ContentControl.ContentProperty, "Uniform")
                Case PicturePositionEnum.UniformToFill
                    caption.SetResourceReference(ContentControl.ContentProperty, "UniformToFill")
            End Select
            caption.VerticalAlignment = System.Windows.VerticalAlignment.Center

            Dim stack = New StackPanel()
            stack.Orientation = Orientation.Horizontal
            stack.Children.Add(image)
            stack.Children.Add(caption)
            Dim c = New ComboBoxItem()
            c.Content = stack
            c.Tag = pos

            PositionCombo.Items.Add(c)
        Next
        ' This selection happens before the handlers below are attached, so it does not trigger a
        ' preview.
        PositionCombo.SelectedIndex = 0

        AddHandler PositionCombo.SelectionChanged, AddressOf cbPicturePosotion_SelectionChanged
        AddHandler BrowseButton.Click, AddressOf addPicture_Click

        '标准颜色及暗色的标准调色板 
        Dim standColors As List(Of Color) = ColorHelper.GenStandardColors(32)

        ' The items are Color values, which the colour handler casts back from SelectedValue.
        For Each c In standColors
            BackgroundOptions.Items.Add(c)
        Next

        AddHandler BackgroundOptions.SelectionChanged, AddressOf ListBox_SelectionChanged


        ' The preview takes the application window's size, so SetBackground can express image
        ' sizes as fractions of that size.
        Dim size As Rect = AppState.WindowRect
        PreviewCanvas.Width = size.Width
        PreviewCanvas.Height = size.Height
        PreviewBorder.Width = size.Width
        PreviewBorder.Height = size.Height
    End Sub


    ''' <summary>
    ''' 设置背景
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetBackground()
        ' Rebuilds the preview brush from mBackground.Type: a solid brush for colour types, an
        ' image brush for picture types, and a tile brush from UiHelpers for none.
        Select Case mBackground.Type
            Case BgType.darkColor, BgType.color

                PreviewCanvas.Background = New SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString(mBackground.ColorString), Color))
            Case BgType.pictureTile, BgType.picture
                ' Any load or conversion failure is swallowed and leaves the previous preview in
                ' place.
                Try
                    Dim uriStr As String = mBackground.ImageURIString
                    ' A leading $ marks a path relative to the cache folder. "$a.png" becomes the
                    ' cache folder followed directly by a.png, with no separator added.
                    If uriStr.StartsWith("$") Then
                        uriStr = AppState.CacheFiles.CacheFolder & uriStr.Substring(1)
                    End If
                    ' The full-size load only measures the image for the tile viewport. For
                    ' example, a 200×100 image on an 800×600 window gives 0.25 by about 0.167.
                    Dim img As BitmapSource = UiHelpers.LoadBitmapResized(uriStr, -1, -1)
                    '将图片大小转换为相对于白板宽高的比例
                    Dim vewport As Rect = New Rect(0, 0, img.Width / (AppState.WindowRect.Width), img.Height / (AppState.WindowRect.Height))
                    ' The full-size bitmap is released and a collection forced before the smaller
                    ' display copy is loaded.
                    img = Nothing
                    GC.Collect()
                    img = UiHelpers.LoadBitmapResized(uriStr, -1, 300)
                    img.Freeze()
                    ' The viewport is relative and was taken from the full-size image, so tiling
                    ' follows the original size even though the brush uses the reduced copy.
                    PreviewCanvas.Background = getImageBrush(img, mBackground.PicturePosition, vewport)
                Catch
                End Try
            Case BgType.none
                PreviewCanvas.Background = UiHelpers.CreateTileBrush(48)

        End Select
    End Sub

    ''' <summary>
    ''' 获取图片画刷，根据不同的填充方式返回不同的画刷
    ''' </summary>
    ''' <param name="image"></param>
    ''' <param name="pos">图片放置位置</param>
    ''' <param name="viewPort">采用平铺方式时，平铺窗口大小</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getImageBrush(ByVal image As BitmapSource, ByVal pos As PicturePositionEnum, ByVal viewPort As Rect) As ImageBrush


        ' Maps each placement to Stretch and TileMode. Only Tile uses the viewport, and any
        ' unlisted value keeps ImageBrush defaults.
        Dim brush = New ImageBrush(image)
        Select Case pos
            Case PicturePositionEnum.UniformToFill
                brush.Stretch = Stretch.UniformToFill
                brush.TileMode = TileMode.None
            Case PicturePositionEnum.Uniform
                brush.Stretch = Stretch.Uniform
                brush.TileMode = TileMode.None
            Case PicturePositionEnum.Fit
                brush.Stretch = Stretch.Fill
                brush.TileMode = TileMode.None
            Case PicturePositionEnum.Tile

                brush.Stretch = Stretch.Fill
                ' Relative to the canvas bounds, one tile covers the image's share of the window
                ' and repeats from the top-left.
                brush.Viewport = viewPort
                brush.ViewportUnits = BrushMappingMode.RelativeToBoundingBox
                brush.AlignmentX = AlignmentX.Left
                brush.AlignmentY = AlignmentY.Top
                brush.TileMode = TileMode.Tile
            Case PicturePositionEnum.Center
                ' Draws the image at its natural size, centred and clipped by the canvas if it is
                ' larger.
                brush.Stretch = Stretch.None
                brush.AlignmentX = AlignmentX.Center
                brush.AlignmentY = AlignmentY.Center
                brush.TileMode = TileMode.None
        End Select
        brush.Freeze()
        Return brush

    End Function

    Private Sub DismissButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DismissButton.Click

    End Sub


#Region "Event Handlers"

    ''' <summary>
    ''' 选择图片填充方式
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cbPicturePosotion_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        Try
            ' When nothing is selected, reading Tag throws and the catch ignores the change.
            Dim pos As PicturePositionEnum = CType(CInt(DirectCast(PositionCombo.SelectedItem, ComboBoxItem).Tag),
            PicturePositionEnum)
            '所选择的图片放置位置
            mBackground.PicturePosition = pos
            ' Only the placement changes and the type stays as it was, so a colour background
            ' still previews as a colour.
            SetBackground()

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 选择图片
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub addPicture_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim dialog = New Microsoft.Win32.OpenFileDialog()
        dialog.Filter = "jpg Pics (*.jpg)|*.jpg|png Pics (*.png)|*.png|bmp Pics (*.bmp)|*.bmp|gif Pics (*.gif)|*.gif"
        ' The dialog opens in a "shapes" subfolder of InitialDirectory, for example
        ' Documents\shapes by default.
        dialog.InitialDirectory = System.IO.Path.Combine(InitialDirectory(), "shapes")
        If dialog.ShowDialog().GetValueOrDefault() Then
            pickImageUri = dialog.FileName
            ' The result of CacheScaledImage is stored, not the picked path. SetBackground treats
            ' a result starting with $ as relative to the cache folder.
            mBackground.ImageURIString = UiHelpers.CacheScaledImage(pickImageUri)
            ' This switches to plain picture even if pictureTile was active, but SetBackground
            ' renders both the same way.
            mBackground.Type = BgType.picture
            SetBackground()

        End If

    End Sub


    ''' <summary>
    ''' 选择颜色
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ListBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        Dim colorList = DirectCast(e.Source, ListBox)

        ' SelectedValue is Nothing when the selection is cleared, and then the background stays
        ' unchanged.
        If colorList IsNot Nothing AndAlso colorList.SelectedValue IsNot Nothing Then
            Dim selectedColor As Color = CType(colorList.SelectedValue, Color)
            ' Color.ToString gives the #AARRGGBB form that SetBackground parses back with
            ' ColorConverter.
            mBackground.ColorString = selectedColor.ToString()
            mBackground.Type = BgType.color
            SetBackground()
        End If


    End Sub
#End Region

End Class
