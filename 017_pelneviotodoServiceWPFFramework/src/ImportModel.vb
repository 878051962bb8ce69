''' <summary>
''' Carries a target type name, and its unique key is a new GUID on every read, so repeated reads
''' never return the same key.
''' </summary>
Public Class ImportModel
    Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel

    Public Property TargetType As String

    Public ReadOnly Property UniqueModelKey As String Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel.UniqueModelKey
        Get
            Return Guid.NewGuid.ToString
        End Get
    End Property

End Class
