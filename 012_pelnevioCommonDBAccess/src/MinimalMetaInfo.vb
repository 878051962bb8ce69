''' <summary>
''' Pairs a partition key with an object type label for stored objects.
''' </summary>
Public Class MinimalMetaInfo


  Public Property PartitionKey As String

  Public Property ObjectType As String

End Class
