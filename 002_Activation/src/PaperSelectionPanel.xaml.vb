Imports System.Windows.Controls

''' <summary>
''' PaperSelectionPanel.xaml 的交互逻辑
''' </summary>
Partial Public NotInheritable Class PaperSelectionPanel
    Inherits UserControl
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Holds the result of the last CollectSelectedPapers call; it stays Nothing until that first
    ''' runs.
    ''' </summary>
    Private index_arr As System.Array

    Friend Function GetSelectedPapers() As System.Array
        Return index_arr
    End Function

    ''' <summary>
    ''' 获取当前新增页码
    ''' </summary>
    Friend Sub CollectSelectedPapers()
        Dim listData = New ArrayList
        ' IsChecked is nullable, and an unset state counts as not checked.
        If CurrentPaperRadio.IsChecked Then
            Dim index As Integer = MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper.Index
            listData.Add(index)
        ElseIf AllPapersRadio.IsChecked Then
            ' Adds every zero-based index; with 3 papers the result is {0, 1, 2}.
            For i As Integer = 0 To MainViewModel.Current.IDrawBoard.DrawingPapers.PaperCount - 1
                listData.Add(i)
            Next
        ElseIf RangeRadio.IsChecked Then
        End If

        ' The range option adds nothing, so it yields an empty array, as does no option checked.
        index_arr = listData.ToArray()
    End Sub

    ''' <summary>
    ''' 选中新增页码
    ''' </summary>
    Private Sub ConfirmButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Refreshes the array that GetSelectedPapers returns.
        CollectSelectedPapers()
    End Sub
End Class
