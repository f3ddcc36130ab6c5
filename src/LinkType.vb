''' <summary>
''' Enumerates three values, where Both (3) equals EditOnly Or DeleteOnly (1 Or 2).
''' </summary>
Public Enum LinkType
    EditOnly = 1
    DeleteOnly = 2
    Both = 3
End Enum
