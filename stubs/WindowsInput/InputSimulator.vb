' Plain stand-in for the InputSimulator library (assembly WindowsInput), which sends keyboard and mouse input through
' the Windows SendInput call and is not served here. The board only creates an InputSimulator and never uses it, so
' the class is empty.
Namespace WindowsInput

    Public Class InputSimulator
    End Class

End Namespace
