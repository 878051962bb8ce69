''' <summary>
''' Basisklasse für Caches
''' </summary>
''' <typeparam name="TDataItem">Die Datenklasse</typeparam>
Public MustInherit Class GenericObjectCache(Of TDataItem As GenericObjectBase,
                                               TDBDocument As GenericDBDocumentBase(Of TDataItem))
    Inherits DBItemCacheBase(Of TDBDocument)
    ''' <summary>
    ''' Instanziiert einen Cache
    ''' </summary>
    ''' <param name="database">Zugriff auf die Datenbank</param>
    Sub New(ByVal database As DBAccess.CustomerDB)
        ' Each cache built this way gets its own new factory.
        MyBase.New(database, New GenericDBDocumentFactory(Of TDataItem, TDBDocument))
    End Sub

    ''' <summary>
    ''' Lets a derived cache pass a factory it builds once and shares, instead of a new one per
    ''' cache.
    ''' </summary>
    Sub New(ByVal database As DBAccess.CustomerDB,
                    ByVal factory As pelnevio.Common.Utilities.DBItemMessages.DBItemFactory(Of TDBDocument))
        MyBase.New(database, factory)

    End Sub
End Class
