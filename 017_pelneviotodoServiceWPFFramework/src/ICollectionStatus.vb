''' <summary>
''' Status values a view can bind to while a collection is loading.
''' </summary>
Public Interface ICollectionStatus


    ReadOnly Property ExpectedTotalCount As Long
    ReadOnly Property LoadedCount As Long

    ReadOnly Property IsBusy As Boolean
    ''' <summary>
    ''' The counts are Long, so they are not limited to the Integer range.
    ''' </summary>
    ReadOnly Property IsIndeterminate As Boolean 'If TRUE the progressbar become invisible and disappear: no activity avaibable until internet connection is good
End Interface
