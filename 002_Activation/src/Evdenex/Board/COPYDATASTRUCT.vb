' Mirrors the Win32 COPYDATASTRUCT field layout that WM_COPYDATA messages carry.
Imports Activation
Namespace Global.Evdenex.Board
Public Structure COPYDATASTRUCT
    Public dwData As IntPtr
    Public cbData As Integer
    Public lpData As IntPtr
End Structure
End Namespace
