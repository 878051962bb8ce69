Imports GalaSoft.MvvmLight.Ioc
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities

Public Class CustomerDB
    Inherits CosmosDBBase

    Public Class Config
        Inherits CosmosDBConfigBase

        Public CollectionName As String
        Public ModelProvider As DataModelProvider
    End Class

    Public ModelProvider As DataModelProvider

    ''' <summary>
    ''' PreferredConstructor makes the MVVM Light SimpleIoc container pick this overload; the
    ''' collection name and model provider both come from the same Config.
    ''' </summary>
    <PreferredConstructor>
    Public Sub New(config As Config, localCache As IOfflineCache(Of String), messenger As IMessenger)

        MyBase.New(config, config.CollectionName, localCache, messenger)

        ModelProvider = config.ModelProvider
    End Sub

    ''' <summary>
    ''' Overload with no offline cache or messenger; the model provider is still copied from the
    ''' config.
    ''' </summary>
    Public Sub New(config As Config)
        MyBase.New(config, config.CollectionName)

        ModelProvider = config.ModelProvider
    End Sub

End Class
