Imports System.Windows.Threading
Namespace Global.Evdenex.Ex
Public NotInheritable Class DispatcherHelper
    ''' <summary>
    ''' Lets the current thread's dispatcher run everything queued down to Background priority (layout, rendering,
    ''' input) before returning.
    ''' </summary>
    Public Shared Sub DoEvents()
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub() frame.Continue = False))
        Dispatcher.PushFrame(frame)
    End Sub
End Class
End Namespace
