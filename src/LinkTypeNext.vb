''' <summary>
''' Mirrors LinkType's values; no member is 0, which is an unset variable's default.
''' </summary>
Public Enum LinkTypeNext
    EditOnly = 1
    DeleteOnly = 2
    Both = 3
End Enum
