''' <summary>
''' State that the helper writes to shared memory; None is 0, and App lets the program start without
''' the licence check when the state is Authorized.
''' </summary>
Public Enum ResultCode As Integer
    None = 0
    Authorized = 2
End Enum
