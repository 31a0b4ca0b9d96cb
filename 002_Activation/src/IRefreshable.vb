''' <summary>
''' Contract for objects that can be told to refresh themselves.
''' </summary>
Friend Interface IRefreshable
    Sub Refresh()
End Interface
