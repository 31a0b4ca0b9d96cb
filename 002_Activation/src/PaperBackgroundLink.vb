Imports System.Windows
Imports Evdenex.DrawingInterface

''' <summary>
''' The background that the picker hands on when its dialog is confirmed (MainViewModel.PagesAndTools.vb
''' reads it from the picker's element bsp).
''' </summary>
Friend NotInheritable Class PaperBackgroundLink
    Public ReadOnly Property PaperBackground As PaperBackground

    Public Sub New(ByVal background As PaperBackground)
        PaperBackground = background
    End Sub
End Class

''' <summary>
''' The picker's element bsp: UpdateBindingSource takes the picker's current settings into a
''' PaperBackgroundLink held in Tag; HasText tells whether that link holds the text its kind draws
''' from (an image path for the image kinds, a colour for the others).
''' </summary>
Friend NotInheritable Class PaperBackgroundLinkBox
    Inherits FrameworkElement

    Friend ReadOnly Property HasText As Boolean
        Get
            Dim link = TryCast(Tag, PaperBackgroundLink)
            If link Is Nothing Then Return False
            Dim bg = link.PaperBackground
            Return Not String.IsNullOrEmpty(If(bg.IsImage(), bg.ImageURIString, bg.ColorString))
        End Get
    End Property

    Friend Sub UpdateBindingSource()
        Dim owner As DependencyObject = Me
        Do Until owner Is Nothing OrElse TypeOf owner Is PaperBackgroundPicker
            owner = LogicalTreeHelper.GetParent(owner)
        Loop
        If owner IsNot Nothing Then Tag = New PaperBackgroundLink(DirectCast(owner, PaperBackgroundPicker).Background())
    End Sub
End Class
