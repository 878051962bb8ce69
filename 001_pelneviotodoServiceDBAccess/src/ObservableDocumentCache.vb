Imports System.Runtime.CompilerServices
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Utilities


''' <summary>
''' Provides a global Cache mechanism for arbibtrary documents stored in the DB to be shared globally
''' </summary>
''' <typeparam name="TDocument"></typeparam>
Public Class ObservableDocumentCache(Of TDocument)
    Inherits ObservableCacheBase(Of ObservableDocumentCache(Of TDocument).UniqueID, TDocument)

    Dim _Storage As IOfflineCache(Of String)
    Dim _Backend As CosmosDBBase

    Public Sub New(storage As IOfflineCache(Of String), db As CosmosDBBase)
        MyBase.New(False)
        _Storage = storage
        _Backend = db
    End Sub

    ''' <summary>
    ''' Platform dependent Mechanism that loads the sepcific item into the cache if not present
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <returns></returns>
    Protected Overrides Function _LoadValueAsync(key As UniqueID) As Task(Of TDocument)
        ' The storage caches under UniqueID.ToString and, on a miss, hands that same string to
        ' LoadFromIDString. ToString and From(String) must therefore stay inverse to each
        ' other.
        Return _Storage.TryGetDataAsync(Of TDocument)(key.ToString, AddressOf LoadFromIDString)
    End Function

    Private Function LoadFromIDString(key As String) As Task(Of TDocument)
        Dim ID = UniqueID.From(key)
        ' DatabaseID is passed as the item id and DocumentID as the partition key, in the
        ' order the constructor stored them.
        Return _Backend.GetItemById(Of TDocument)(ID.DatabaseID, ID.DocumentID)
    End Function


    ''' <summary>
    ''' The Unique Identifier for entries of the Document Cache
    ''' </summary>
    Public Class UniqueID
        Implements IEquatable(Of UniqueID)

        Public DatabaseID, DocumentID As String

        Private _ID As String

        ''' <summary>
        ''' Create a unique ID Tuple from an item- and partition key
        ''' </summary>
        Private Sub New(itemID As String, partitionKey As String)
            Me.DatabaseID = itemID
            Me.DocumentID = partitionKey
            ' Equality and hashing both use only this combined string. For example, item "a1"
            ' with partition "p7" gives "a1@p7".
            _ID = String.Format("{0}@{1}", Escape(itemID), Escape(partitionKey))
        End Sub

        Private Shared Function Escape(s As String) As String
            If s Is Nothing Then Return s
            Return s.Replace("%", "%25").Replace("@", "%40")
        End Function

        Private Shared Function Unescape(s As String) As String
            Return s.Replace("%40", "@").Replace("%25", "%")
        End Function

        Public Overrides Function ToString() As String
            Return _ID
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _ID.GetHashCode
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Nothing and objects of other types compare unequal here instead of throwing.
            If TypeOf obj Is UniqueID Then
                Return EqualsSpecific(obj)
            Else
                Return False
            End If
        End Function

        Public Function EqualsSpecific(other As UniqueID) As Boolean Implements IEquatable(Of UniqueID).Equals
            Return _ID = other._ID
        End Function

        Public Shared Function From(id As DocumentLoaderBase.IDResponse) As UniqueID
            Return New UniqueID(id.DatabaseID, id.DocumentID)
        End Function
        Public Shared Function From(s As String) As UniqueID
            ' This expects the "itemID@partitionKey" form from ToString. A string without "@"
            ' has a single token, so Tokens(1) throws IndexOutOfRangeException.
            Dim Tokens() As String = s.Split("@")
            Return New UniqueID(Unescape(Tokens(0)), Unescape(Tokens(1)))
        End Function
        Public Shared Function From(databaseID As String, documentID As String) As UniqueID
            Return New UniqueID(databaseID, documentID)
        End Function

    End Class


End Class
