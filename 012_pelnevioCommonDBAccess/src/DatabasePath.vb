''' <summary>
''' Holds a database name and a collection name, parsed from "database/collection" text or given
''' separately.
''' </summary>
Public Class DatabasePath
    Public Sub New(ByVal path As String)
        Dim i = path.Trim.Split("/"c)
        DatabaseName = i(0).Trim.ToLower
        CollectionName = i(1).Trim.ToLower
    End Sub

    ''' <summary>
    ''' Unlike the text form, names here are neither trimmed nor lowercased.
    ''' </summary>
    Public Sub New(ByVal database As String, ByVal collection As String)
        DatabaseName = database
        CollectionName = collection
    End Sub

    Public Property DatabaseName As String
    Public Property CollectionName As String
End Class
