''' <summary>
''' The modes take implicit values 0, 1 and 2, so Disable is the default.
''' </summary>
Friend Enum PalmRejectionMode As Integer
    Disable
    PalmOnly
    PalmAndFinger
End Enum
