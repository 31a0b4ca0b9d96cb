Imports System.Reflection
Imports System.Windows.Input
Namespace Global.Evdenex.Ex.Tablet
''' <summary>
''' Turns off WPF's stylus and touch support (RealTimeStylus) so that touch arrives as mouse input,
''' by removing every tablet device from WPF's stylus logic.
''' </summary>
Public NotInheritable Class TabletHelper
    ''' <summary>
    ''' Does nothing when WPF sees no tablet device or its internals cannot be reached.
    ''' </summary>
    Public Shared Sub TryDisableWPFTabletSupport()
        Try
            Dim devices As TabletDeviceCollection = System.Windows.Input.Tablet.TabletDevices
            If devices.Count = 0 Then Return
            Dim stylusLogic As Object = GetType(InputManager).InvokeMember("StylusLogic", BindingFlags.GetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, InputManager.Current, Nothing)
            If stylusLogic Is Nothing Then Return
            While devices.Count > 0
                stylusLogic.GetType().InvokeMember("OnTabletRemoved", BindingFlags.InvokeMethod Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, stylusLogic, New Object() {CUInt(0)})
            End While
        Catch
        End Try
    End Sub
End Class
End Namespace
