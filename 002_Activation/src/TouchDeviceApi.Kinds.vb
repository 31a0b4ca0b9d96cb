''' <summary>
''' The enums of TouchDeviceApi's structures and status. Only the zero value is named: no caller in
''' these sources names another. Each takes the width of the fields beside it, and the status that
''' of the Byte the other calls return.
''' </summary>
Partial Friend NotInheritable Class TouchDeviceApi
    Public Enum DeviceKind As Short
        None
    End Enum

    Public Enum ConnectionKind As Short
        None
    End Enum

    Public Enum SensorKind As UShort
        None
    End Enum

    Public Enum TouchStatusCode As Byte
        None
    End Enum
End Class
