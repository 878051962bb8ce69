' Defines the result objects for database save, delete, restore and load transactions, a
' quick-search response and a document wrapper that holds raw DocumentInfo. IOTransactionResult
' records an error through LastException, which logs it and clears Success. RawJSONDocument
' implements IDBItem by keeping whatever DocumentInfo SetDoc receives, normally through its nested
' Factory. Its match, emptiness, validity, ownership and definition checks return fixed results.
' Its reads go through the stored DocumentInfo, so SetDoc must run before CurrentID,
' UniqueModelKey, the user checks or Value are called.
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging

Public Class ProjectResourceIdentity
    Public Property DocumentID As String
    Public Property DatabaseID As String
    Public Property StringVersion As String
End Class

''' <summary>
''' Abstact baseclass for DB transaction results
''' </summary>
Public MustInherit Class IOTransactionResult
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())
    ''' <summary>
    ''' Starts False, and assigning a non-null LastException forces it back to False; nothing in
    ''' this class sets it to True.
    ''' </summary>
    Public Success As Boolean = False
    Public Property LastException As Exception
        Get
            Return _Lastexception
        End Get
        Set(value As Exception)
            ' A null assignment is ignored and keeps any earlier exception and Success value. A
            ' non-null one is logged before it is stored.
            If Not value Is Nothing Then
                log.Error(value, "Caught Exception during Transaction")
                Success = False
                _Lastexception = value
            End If
        End Set
    End Property
    Private _Lastexception As Exception
End Class

Public Class SaveResult
    Inherits IOTransactionResult
    Public DatabaseID As String
    Public Timestamp As Long
End Class

Public Class DeleteResult
    Inherits IOTransactionResult
End Class

Public Class RestoreResult
    Inherits IOTransactionResult
End Class

Public Class LoadResult
    Inherits IOTransactionResult
End Class

Public Class QuickSearchResponse
    Public Property ResultCount As Long
    ''' <summary>
    ''' The search reports a failure by holding the exception here instead of throwing it.
    ''' </summary>
    Public Property ThrewException As Exception = Nothing
    Public Property TooManyResults As Boolean = False
    Public Property Results As IEnumerable(Of DatabaseObjectIdentity)
End Class


Public Class RawJSONDocument
    Implements DBItemMessages.IDBItem
    Public Class Factory
        Inherits DBItemMessages.DBItemFactory(Of RawJSONDocument)
        Private Shared _Default As Factory
        Public Shared ReadOnly Property [Default] As Factory
            Get
                ' The factory is created on the first read of Default and reused on later reads.
                If _Default Is Nothing Then _Default = New Factory
                Return _Default
            End Get
        End Property

        Public Overrides Function CreateFaultyItem(info As FaultInformation) As RawJSONDocument
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' The first SetDoc call on a new instance stores doc and reports Accepted. The wrapper is
        ''' returned as an already completed task, with no I/O.
        ''' </summary>
        Protected Overrides Function _FactoryFunctionAsync(doc As DBItemMessages.DocumentInfo) As Task(Of RawJSONDocument)
            Dim ret = New RawJSONDocument
            ret.SetDoc(doc)
            Return Task.FromResult(ret)
        End Function
    End Class

    Private _DocInfo As DBItemMessages.DocumentInfo
    Private _CurrentID As DatabaseObjectIdentity

    Public Property CurrentID As DatabaseObjectIdentity Implements DBItemMessages.IDBItem.CurrentID
        Get
            ' The identity comes from the stored DocumentInfo, and assigning it throws.
            Return _DocInfo.CurrentID
        End Get
        Set(value As DatabaseObjectIdentity)
            Throw New NotImplementedException
        End Set
    End Property
    Public ReadOnly Property UniqueModelKey As String Implements DBItemMessages.IDBItem.UniqueModelKey
        Get
            ' Two documents with the same DocumentID produce the same key, whatever their
            ' DatabaseID.
            Return CurrentID.DocumentID
        End Get
    End Property

    Public Function SetDoc(docInfo As DBItemMessages.DocumentInfo) As DBItemMessages.IDBItem.ConversionResults Implements DBItemMessages.IDBItem.SetDoc
        ' The first assignment reports Accepted. An equal document, by DocumentInfo.Equals,
        ' reports NoChange and keeps the old one. A different document replaces it and reports
        ' Updated.
        If _DocInfo Is Nothing Then
            _DocInfo = docInfo
            Return DBItemMessages.IDBItem.ConversionResults.Accepted
        Else
            If _DocInfo.Equals(docInfo) Then
                Return DBItemMessages.IDBItem.ConversionResults.NoChange
            Else
                _DocInfo = docInfo
                Return DBItemMessages.IDBItem.ConversionResults.Updated
            End If
        End If
    End Function

    Public Function ToDoc() As DBItemMessages.DocumentInfo Implements DBItemMessages.IDBItem.ToDoc
        Return _DocInfo
    End Function

    Public Function GetMetaInfo() As Json.MetaInformationBase Implements DBItemMessages.IDBItem.GetMetaInfo
        ' Before SetDoc has stored a document, this throws instead of creating new meta
        ' information.
        If Not _DocInfo Is Nothing Then
            Return _DocInfo.Info
        Else
            Throw New NotImplementedException("Cannot create New RawJSONDocument")
        End If
    End Function

    Public Sub OnStored(msg As DBItemMessages.Stored) Implements DBItemMessages.IDBItem.OnStored
        Throw New NotImplementedException("RAWJsonDocument is not supposed to be stored")
    End Sub

    Public Function MatchValueAsync(path As String, value As String, matchType As Syrenia.Expressions.MatchTypes, matchOptions As Syrenia.Expressions.MatchOptions) As Task(Of Boolean) Implements DBItemMessages.IDBItem.MatchValueAsync
        Return Task.FromResult(True)
    End Function

    Function IsEmptyAsync(path As String) As Task(Of Boolean) Implements DBItemMessages.IDBItem.IsEmptyAsync
        Return Task.FromResult(False)
    End Function

    Function IsValidAsync(path As String) As Task(Of Boolean) Implements DBItemMessages.IDBItem.IsValidAsync
        Return Task.FromResult(True)
    End Function

    Function IsOwnedAsync(path As String) As Task(Of Boolean) Implements DBItemMessages.IDBItem.IsOwnedAsync
        Return Task.FromResult(True)
    End Function

    Public Function MatchDefinition(definition As String) As Boolean Implements DBItemMessages.IDBItem.MatchDefinition
        Return True
    End Function

    Public Function MadeByCurrentUser() As Boolean Implements DBItemMessages.IDBItem.MadeByCurrentUser
        ' The DirectCast requires Info to be a Json.MetaInformation, otherwise it throws
        ' InvalidCastException. The stamp's UserID is compared with the one in CosmosDBBase.Stamp.
        Return DirectCast(_DocInfo.Info, Json.MetaInformation).Stamp.UserID = CosmosDBBase.Stamp.UserID
    End Function

    Public Function MadeByUser(userID As String) As Boolean Implements DBItemMessages.IDBItem.MadeByUser
        Return DirectCast(_DocInfo.Info, Json.MetaInformation).Stamp.UserID = userID
    End Function

    Public Function MatchDocumentStatus(intValue As Integer) As Boolean Implements DBItemMessages.IDBItem.MatchDocumentStatus
        ' Compares the status as an integer. For example, a stored status of 1 matches intValue 1,
        ' the same status the loader's query filters for.
        Return CInt(GetMetaInfo.DocumentStatus) = intValue
    End Function

    Public Function Value(Of T)(path As String) As T
        ' Data is treated as a JToken, and the value is read from the "_v" child of the selected
        ' node. For example, path "a.b" reads a.b._v as T. If SelectToken finds nothing, it
        ' returns Nothing and the call throws.
        Return DirectCast(_DocInfo.Data, Newtonsoft.Json.Linq.JToken).SelectToken(path).Value(Of T)("_v")
    End Function

    Public Overrides Function ToString() As String
        Return New DBItemMessages.TodoDbDocument(_DocInfo).ToString
    End Function
End Class
