''' <summary>
''' Workspace modes and roles; WorkspaceContext holds one of each.
''' </summary>
Public Enum WorkspaceModes
    Undefined
    Normal
    [ReadOnly]
    CreateOnly
    Audit
End Enum

Public Enum WorkspaceRoles
    Undefined
    Customer
    Administrator
    Developer
End Enum
