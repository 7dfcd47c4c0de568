''' <summary>
''' Two deactivation choices, numbered local = 0 and remote = 1 by order.
''' </summary>
Public Enum DeactivationMode
    local
    remote
End Enum
