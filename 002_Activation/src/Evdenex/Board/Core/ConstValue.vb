Namespace Global.Evdenex.Board.Core
''' <summary>
''' File extensions, lower case with the leading dot as FileInfo.Extension gives them, and the
''' names of the INI file under %ProgramData% that holds the folder of files sent to students.
''' </summary>
Public NotInheritable Class ConstValue
    Public Const JPG As String = ".jpg"
    Public Const PNG As String = ".png"
    Public Const BMP As String = ".bmp"
    Public Const XIAOTIE As String = ".xtb"
    Public Const SVG As String = ".svg"
    Public Const MP3 As String = ".mp3"
    Public Const WAV As String = ".wav"
    Public Const WMA As String = ".wma"
    Public Const MP4 As String = ".mp4"
    Public Const AVI As String = ".avi"
    Public Const WMV As String = ".wmv"
    Public Const FLV As String = ".flv"
    Public Const MKV As String = ".mkv"
    Public Const MPEG As String = ".mpeg"
    Public Const MPG As String = ".mpg"
    Public Const TS As String = ".ts"
    Public Const RMVB As String = ".rmvb"
    Public Const PPT As String = ".ppt"
    Public Const PPTX As String = ".pptx"
    Public Const EVDENEX_PARENT_FOLDER As String = "EvdeNex"
    Public Const EVDENEX_INI_FILE As String = "Evdenex.ini"
    Public Const EVDENEX_INI_MEMBER_SELECT As String = "MemberSelect"
End Class
End Namespace
