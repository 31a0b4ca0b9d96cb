Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Evdenex.Controls
Namespace Global.Evdenex.UI.Buttons

''' <summary>
''' The toolbar's button groups (kept as data in Buttons.xml) and the controls made from them.
''' </summary>
Public NotInheritable Class ButtonManager

    ''' <summary>Erasers and selection, then the texture brushes.</summary>
    Public Shared Function GetStrokesButtonInfo() As ButtonInfo
        Return ButtonInfo.LoadGroup("Strokes")
    End Function

    ''' <summary>Pens and shapes, then the stamps.</summary>
    Public Shared Function GetDrawingButtonInfo() As ButtonInfo
        Return ButtonInfo.LoadGroup("Drawing")
    End Function

    ''' <summary>Measuring, capture and colour tools, and the utilities that MainViewModel.ExecuteToolCommand opens.</summary>
    Public Shared Function GetUtilitiesButtonInfo() As ButtonInfo
        Return ButtonInfo.LoadGroup("Utilities")
    End Function

    ''' <summary>The group that holds picture backgrounds, with the button that picks more.</summary>
    Public Shared Function GetBackgroundButtonInfo() As ButtonInfo
        Return ButtonInfo.LoadGroup("Background")
    End Function

    ''' <summary>
    ''' Makes the control that TypeName names (a type of Evdenex.Controls or of WPF), and for a SplitButton the
    ''' controls of its children, in order, in its popup. The command itself is left to the caller. A button whose
    ''' info gives no parameter passes itself, so that a command can find the group that holds it.
    ''' </summary>
    Public Shared Function CreateButton(info As ButtonInfo) As Control
        Dim type = If(GetType(SplitButton).Assembly.GetType(info.TypeName), GetType(Button).Assembly.GetType(info.TypeName, True))
        Dim btn = CType(Activator.CreateInstance(type), Control)
        btn.Tag = info.Tag
        btn.Visibility = If(info.Visibility, Visibility.Visible, Visibility.Collapsed)
        If TypeOf btn Is ContentControl Then
            CType(btn, ContentControl).Content = info.Content
        End If
        If TypeOf btn Is RadioButton Then
            CType(btn, RadioButton).GroupName = info.GroupName
        End If
        If TypeOf btn Is ButtonBase Then
            CType(btn, ButtonBase).CommandParameter = If(info.CommandParameter, btn)
        End If
        If TypeOf btn Is SplitButton AndAlso info.Children IsNot Nothing Then
            For Each child In info.Children
                CType(btn, SplitButton).PopupContent.Add(CreateButton(child))
            Next
        End If
        Return btn
    End Function

End Class
End Namespace
