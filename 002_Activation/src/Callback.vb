''' <summary>
''' Points to any Sub that takes no parameters and returns nothing.
''' </summary>
Public Delegate Sub Callback()
