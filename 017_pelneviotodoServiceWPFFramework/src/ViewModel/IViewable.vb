Imports pelnevio.todoService.Common.ViewModel
Imports System.ComponentModel
Imports System.Windows.Data

Namespace ViewModel

''' <summary>
''' Inherits IRefreshable, so every viewable item can also be refreshed.
''' </summary>
Public Interface IViewable
    Inherits IRefreshable

    ReadOnly Property ViewSource As CollectionViewSource

    ''' <summary>
    ''' for commiting to database this will get a problem, if more than one dataview ever derive from this interface. 
    ''' </summary>
    ReadOnly Property DefaultView As ICollectionView


End Interface

End Namespace
