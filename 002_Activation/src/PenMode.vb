''' <summary>
''' The pen mode the board leaves when a sent file is pasted (SendingWindowManager); NohingMode is the only one named.
''' Its caller hands the value on as the text of the notice that follows a send.
''' </summary>
Friend Enum PenMode
    NohingMode
End Enum
