Imports pelnevio.Common.DBAccess.CosmosDBAccessProvider

''' <summary>
''' Holds two permission tokens, one for the service and one for data.
''' </summary>
Public Class ServiceKeychain
    Public Property ServiceToken As PermissionToken
    Public Property DataToken As PermissionToken
End Class
