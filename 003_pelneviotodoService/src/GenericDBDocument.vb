Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Utilities.DBItemMessages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Non-generic base, so code can refer to any document whatever its data type.
''' </summary>
Public MustInherit Class GenericDBDocumentBase
    Inherits ObservableObject

End Class

Public MustInherit Class GenericDBDocumentBase(Of TDataObject As GenericObjectBase)
    Inherits GenericDBDocumentBase
    Implements IDBItem
    ''' <summary>
    ''' Shared fields of a generic class exist once per closed type, so each TDataObject has its own
    ''' register and its own DefinitionIdentifier.
    ''' </summary>
    Protected Shared TypeRegister As ITypeRegister
    Public Shared DefinitionIdentifier As String = ""
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Shared Sub Register(Of TDB, TData)(toRegister As ITypeRegister)
        ' The identifier must be set before calling, as the EmailTemplate shared constructor does.
        If DefinitionIdentifier = "" Then Throw New TypeInitializationException(GetType(TDB).FullName, New ArgumentNullException("DefinitionIdentifier"))
        If TypeRegister Is Nothing Then TypeRegister = New GenericCustomerObjectBase.GenericCustomerObjectRegister()
        ' The document type goes into the caller's register and the data type into this class's
        ' own register, both under the same identifier.
        toRegister.Register(GetType(TDB), DefinitionIdentifier)
        TypeRegister.Register(GetType(TData), DefinitionIdentifier)
        log.Info("Registering as {0}", Function() New Object() {DefinitionIdentifier})
    End Sub

    Protected Function SetObject(newData As TDataObject) As Boolean
        Return [Set](Of TDataObject)(Function() Me.WrappedObject, _WrappedObject, newData)
    End Function

    Public ReadOnly Property UniqueModelKey As String Implements Interfaces.IUniqueModel.UniqueModelKey
        Get
            Return CurrentID.DocumentID
        End Get
    End Property

    Public Sub New(wrappedObject As TDataObject)
        MyBase.New()
        ' Assigned to the field directly, so no change notification is raised during construction.
        _WrappedObject = wrappedObject
        ' ObjectID creates a GUID when empty, so the new identity always has a document ID.
        _CurrentID = New DatabaseObjectIdentity With {
            .DocumentID = wrappedObject.ObjectID,
            .DatabaseID = "",
            .DefinitionID = wrappedObject.GetDefinitionID()
        }
    End Sub

    Private _WrappedObject As TDataObject
    Public ReadOnly Property WrappedObject As TDataObject
        Get
            Return _WrappedObject
        End Get
    End Property

    Private _CurrentID As DatabaseObjectIdentity
    Public Property CurrentID As DatabaseObjectIdentity Implements IDBItem.CurrentID
        Get
            Return _CurrentID
        End Get
        Set(value As DatabaseObjectIdentity)
            [Set](Of DatabaseObjectIdentity)(Function() Me.CurrentID, _CurrentID, value)
            ' Keeps the wrapped object's ObjectID equal to the document ID.
            If WrappedObject IsNot Nothing Then WrappedObject.ObjectID = _CurrentID.DocumentID
        End Set
    End Property

    ''' <summary>
    ''' Unlike SetObject, always raises the notification and leaves CurrentID unchanged.
    ''' </summary>
    Public Sub SetItem(internalObject As TDataObject)
        _WrappedObject = internalObject
        Me.RaisePropertyChanged("WrappedObject")
    End Sub

    Public Sub OnStored(msg As Stored) Implements IDBItem.OnStored
        log.Debug("Was sucessfully stored")
    End Sub

    Protected Shared Function FindType(typeName As String, fallback As Func(Of Type)) As Type
        Try
            ' Any failure in the lookup, including a missing key or a register that was never
            ' created, is logged and leads to the fallback. A lookup that succeeds returns its
            ' result even when that result is Nothing.
            Return TypeRegister(typeName)
        Catch ex As Exception
            log.Error(ex, "Error while finding Type")
        End Try
        Return fallback.Invoke()

    End Function

    Public Function SetDoc(docInfo As DocumentInfo) As IDBItem.ConversionResults Implements IDBItem.SetDoc
        ' Data must be a JContainer, and an object or array with no values returns NoChange before
        ' identity or data change. Any other token throws here, outside the Try.
        If Not CType(docInfo.Data, JContainer).HasValues Then Return IDBItem.ConversionResults.NoChange
        ' Decided before _SetDoc so that a first load reports Accepted and a reload reports
        ' Updated.
        Dim isupdate = WrappedObject IsNot Nothing
        ' The new identity stays in place even when _SetDoc fails below.
        Me.CurrentID = docInfo.CurrentID
        Try
            _SetDoc(docInfo)
            If isupdate Then Return IDBItem.ConversionResults.Updated
            Return IDBItem.ConversionResults.Accepted
        Catch ex As Exception
            log.Error(ex, "Error while setting internal Document")
            ' Broadcasts the failure together with the document's identity.
            DBItemMessages.Updated.Send(CurrentID, ex)
            Return IDBItem.ConversionResults.Faulty
        End Try


    End Function

    ''' <summary>
    ''' Looks up the type from the meta information's DefinitionID, not from CurrentID: first in the
    ''' register that Register fills, then by type name. An unknown type throws, which SetDoc
    ''' reports as Faulty.
    ''' </summary>
    Protected Overridable Sub _SetDoc(docInfo As DocumentInfo)
        Dim type = If(TypeRegister IsNot Nothing AndAlso TypeRegister.ContainsKey(docInfo.Info.DefinitionID), TypeRegister(docInfo.Info.DefinitionID), InternalDBDocument.FindTypeByTypeName(docInfo.Info.DefinitionID))
        If type IsNot Nothing Then
            ' A type that does not derive from TDataObject throws InvalidCastException here, which
            ' SetDoc also reports as Faulty.
            SetObject(CType(DirectCast(docInfo.Data, JToken).ToObject(type), TDataObject))
        Else
            Throw New TypeAccessException($"Objecttype {docInfo.Info.DefinitionID} could not be found")
        End If


    End Sub

    Public Function ToDoc() As DocumentInfo Implements IDBItem.ToDoc
        ' Requires a wrapped object; Data is its serialized JSON.
        Return New DocumentInfo With {
                .Info = GetMetaInfo(),
                .Data = WrappedObject.GetData()
            }
    End Function

    Public Function GetMetaInfo() As Json.MetaInformationBase Implements IDBItem.GetMetaInfo
        ' Status is always Current and the class list is always empty.
        Return New Json.MetaInformationBase() With {
                .DefinitionID = WrappedObject.GetDefinitionID(),
                .DocumentID = WrappedObject.ObjectID,
                .Classes = New List(Of String),
                .DocumentStatus = Json.DocumentStati.Current,
                .ProjectID = WrappedObject.ProjectID(),
                .Version = WrappedObject.ClassVersion()
            }
    End Function

    Public Overridable Function MatchValueAsync(path As String, value As String, matchType As todoService.Syrenia.Expressions.MatchTypes, matchOptions As todoService.Syrenia.Expressions.MatchOptions) As Task(Of Boolean) Implements IDBItem.MatchValueAsync
        ' The base implementation matches every value; subclasses override it to filter.
        Return Task.FromResult(True)
    End Function

    Public Overridable Function IsEmptyAsync(path As String) As Task(Of Boolean) Implements IDBItem.IsEmptyAsync
        Return Task.FromResult(False)
    End Function

    Public Overridable Function IsValidAsync(path As String) As Task(Of Boolean) Implements IDBItem.IsValidAsync
        Return Task.FromResult(True)
    End Function

    Public Overridable Function IsOwnedAsync(path As String) As Task(Of Boolean) Implements IDBItem.IsOwnedAsync
        Return Task.FromResult(True)
    End Function

    Public Overridable Function MatchDefinition(definition As String) As Boolean Implements IDBItem.MatchDefinition
        ' Compares the full definition ID, prefix included.
        Return WrappedObject.GetDefinitionID() = definition
    End Function

    Public Overridable Function MadeByCurrentUser() As Boolean Implements IDBItem.MadeByCurrentUser
        Return True
    End Function

    Function MatchDocumentStatus(intValue As Integer) As Boolean Implements IDBItem.MatchDocumentStatus
        ' Because GetMetaInfo always reports Current, this is true only for Current's integer
        ' value.
        Return CInt(GetMetaInfo().DocumentStatus) = intValue
    End Function

    Public Overridable Function MadeByUser(userID As String) As Boolean Implements IDBItem.MadeByUser
        Return True
    End Function

End Class

Public Class GenericDBDocument
    Inherits GenericDBDocumentBase(Of GenericObjectBase)


    Sub New(wrappedObject As GenericObjectBase)
        MyBase.New(wrappedObject)
    End Sub
End Class

Public Class GenericDBDocumentFactory(Of TDataItem As GenericObjectBase, TDBDocument As GenericDBDocumentBase(Of TDataItem))
    Inherits DBItemFactory(Of TDBDocument)

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Overrides Function CreateFaultyItem(info As FaultInformation) As TDBDocument
        Throw New NotImplementedException()
    End Function

    Protected Overrides Function _FactoryFunction(doc As DocumentInfo) As TDBDocument
        Try
            ' Reads the definition from CurrentID, not from the meta information. A missing key
            ' throws, and the catch then returns Nothing.
            Dim tType = GenericCustomerObjectBase.TypeRegister(doc.CurrentID.DefinitionID)
            If tType IsNot Nothing Then
                ' The registered type needs a constructor that takes the definition ID string, as
                ' ArbitraryCustomerObject and EmailTemplate have.
                Dim objInstance As TDBDocument = Activator.CreateInstance(tType, doc.CurrentID.DefinitionID)
                ' The conversion result is ignored, so an item whose data failed to load is still
                ' returned.
                objInstance.SetDoc(doc)
                Return objInstance
            End If
        Catch ex As Exception
            log.Error(ex, "Error Scaffolding Object")
        End Try

        Return Nothing

    End Function
End Class
