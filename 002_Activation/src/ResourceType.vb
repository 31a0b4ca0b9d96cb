''' <summary>
''' Unkonwn takes value 0, so it is the default, and Drawing is 8.
''' </summary>
Public Enum ResourceType
    Unkonwn
    Image
    Audio
    Video
    ClassGame
    MindMap

    PPT
    CBF
    Drawing
End Enum
