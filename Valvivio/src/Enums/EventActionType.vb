Namespace Enums
Public Enum EventActionType
    EmailAction = 0
    CommandAction = 1
    MapAction = 2
    VideoAction = 3
    Email = EmailAction
    Command = CommandAction
    Map = MapAction
    CameraPreset = VideoAction
End Enum
End Namespace
