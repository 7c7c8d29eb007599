' Three enumerations; the button and drop-option members have explicit values starting at one, so
' zero matches none of them.
Option Strict On
Option Explicit On


Public Enum DocFolderMaintenanceMode
    Unspecified
    Caseplan
    Matter
End Enum

Public Enum DocFolderDocumentDragDropButton
    LeftButton = 1
    RightButton = 2
End Enum

Friend Enum DocFolderDropOption
    Link = 1
    Move = 2
    Copy = 3
End Enum
