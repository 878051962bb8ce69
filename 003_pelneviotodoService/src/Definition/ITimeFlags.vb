Imports pelnevio.todoService.Enumerations

Namespace Definition
    ''' <summary>
    ''' Definitions that carry date flags (DateOnly, TimeOnly): date/time fields and date ranges.
    ''' </summary>
    Public Interface ITimeFlags
        Property DateFlags As DateFieldFlags
    End Interface
End Namespace
