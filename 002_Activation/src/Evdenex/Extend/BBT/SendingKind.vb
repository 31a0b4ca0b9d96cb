Namespace Global.Evdenex.Extend.BBT.Model
''' <summary>What is sent to the students: pages of the board, or pictures from the send folder.</summary>
Public Enum SendingKind
    Board
    Book
End Enum
End Namespace
