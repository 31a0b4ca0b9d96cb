''' <summary>
''' State that the helper writes to shared memory; None is 0. App compares it with the number 2, so
''' no other value is named.
''' </summary>
Public Enum ResultCode As Integer
    None = 0
End Enum
