''' <summary>
''' The state machine for each database change
''' </summary>
Public Enum DiskCacheStates
    Unknown = 0
    [Available] = 1
    Unavailable = 2
    Suspended = 3
    ''' <summary>
    ''' Normal, WriteOnly and ReadOnly take the implicit values 4, 5 and 6.
    ''' </summary>
    Normal
    [WriteOnly]
    [ReadOnly]
End Enum
