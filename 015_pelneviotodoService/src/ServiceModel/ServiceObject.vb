Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq
Imports GalaSoft.MvvmLight
Imports System.Threading.Tasks
Imports System.Xml.Linq
Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.Definition

Namespace ServiceModel
    Public Class ServiceObject
        Inherits SubObject
        Implements DBItemMessages.IDBItem
        Implements IEquatable(Of ServiceObject)


        ''' <summary>
        ''' Raised each time IsModelReady turns True, after the object has been registered with
        ''' Stored.
        ''' </summary>
        Public Event ModelReady(sender As Object, e As System.EventArgs)

        Protected Friend _Model As TodoObjectModel
        Private _DataState As DataStates
        Private _IsModelReady As Boolean = False
        Public Sub New(definition As DefinitionObject, dataModelProvider As DataModelProvider)
            MyBase.New(definition, dataModelProvider, "")
        End Sub

        Public Function GetModel() As TodoObjectModel
            Return New TodoObjectModel(_Model.GetJObject())
        End Function

        Public ReadOnly Property DataState As DataStates
            Get
                Return _DataState
            End Get
        End Property

        Public Sub SetDataState(dataState As DataStates)
            If _DataState <> dataState Then
                _DataState = dataState
                RaisePropertyChanged("DataState")
            End If
        End Sub


        Public Property IsModelReady As Boolean
            Get
                Return _IsModelReady
            End Get
            Set(value As Boolean)
                ' Only a change from False to True does work; setting False just clears the flag.
                ' Callers set False before changing the model, so the later True runs the
                ' registration, the event and the Synched state again.
                If _IsModelReady <> value Then
                    _IsModelReady = value
                    If _IsModelReady Then
                        Stored.Register(Me)
                        RaiseEvent ModelReady(Me, New EventArgs)
                        SetDataState(DataStates.Synched)
                    End If
                End If
            End Set
        End Property

        Public Property CurrentID As DatabaseObjectIdentity Implements IDBItem.CurrentID
        Private Shared _OwnerID As String

        ''' <summary>
        ''' Shared by all instances; IsOwnedAsync compares field values against it.
        ''' </summary>
        Public Shared Property OwnerID As String
            Get
                Return _OwnerID
            End Get
            Set(value As String)
                _OwnerID = value
            End Set
        End Property

        Private Shared _CreatorID As String

        ''' <summary>
        ''' Shared by all instances; MadeByCurrentUser compares each document's stamp user against
        ''' it.
        ''' </summary>
        Public Shared Property CreatorID As String
            Get
                Return _CreatorID
            End Get
            Set(value As String)
                _CreatorID = value
            End Set
        End Property

        Protected Overrides Function _GetID() As String
            Return CurrentID.DocumentID
        End Function

        Private _CacheID As String = ""

        Private _DocInfo As DocumentInfo

        ''' <summary>
        ''' Returns Updated whenever the model was rebuilt. It returns Accepted only for a first
        ''' document whose model was kept, and NoChange only when a document was already present and
        ''' the model was kept.
        ''' </summary>
        Public Function SetDoc(docInfo As DBItemMessages.DocumentInfo) As IDBItem.ConversionResults Implements IDBItem.SetDoc
            Dim result As IDBItem.ConversionResults = IDBItem.ConversionResults.NoChange

            ' Reset first, so that setting True at the end raises ModelReady and registers again
            ' even if the flag was already True.
            IsModelReady = False

            If _DocInfo Is Nothing Then
                result = IDBItem.ConversionResults.Accepted
            End If
            ' Must be assigned before SetModel, which reads its CurrentID.
            _DocInfo = docInfo

            If SetModel() Then
                ' Field values are pushed from the model only when SetModel has rebuilt it.
                UpdateValues(_Model)
                result = IDBItem.ConversionResults.Updated
            ElseIf result = IDBItem.ConversionResults.NoChange Then
                result = IDBItem.ConversionResults.NoChange
            End If

            IsModelReady = True

            Return result
        End Function

        ''' <summary>
        ''' Keeps the current model when CurrentID already has the incoming document's DatabaseID.
        ''' Otherwise it takes the document's ID as both _ObjectID and CurrentID and builds a new
        ''' model from its Data, returning True only in that case.
        ''' </summary>
        Private Function SetModel() As Boolean
            Dim result As Boolean
            If CurrentID IsNot Nothing _
                AndAlso CurrentID.DatabaseID = _DocInfo.CurrentID.DatabaseID _
                Then
                result = False
            Else
                _ObjectID = _DocInfo.CurrentID.DocumentID
                CurrentID = _DocInfo.CurrentID
                _Model = New TodoObjectModel(_DocInfo.Data)
                result = True
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns False and changes nothing when the new model equals the current one by Equals.
        ''' </summary>
        Public Function Update(newModel As TodoObjectModel) As Boolean
            If Not newModel.Equals(_Model) Then
                IsModelReady = False
                ' Rebuilt from newModel's JSON, so _Model is a separate instance from the
                ' argument.
                _Model = New TodoObjectModel(newModel.GetJSON)
                SetDataState(DataStates.Dirty)
                ' Sends a Dirty message for CurrentID with this provider's cache token;
                ' IsModelReady stays False until OnStored or SetDoc sets it again.
                Dirty.Send(CurrentID, {_DataModelProvider.CacheToken})
                Return True
            Else
                Return False
            End If
        End Function


        Public Function ToDoc() As DocumentInfo Implements IDBItem.ToDoc
            ' Data comes from the current model, while the metadata is regenerated by GetMetaInfo
            ' and not taken from the loaded document.
            Return New DBItemMessages.DocumentInfo With {
                .Info = GetMetaInfo(),
                .Data = _Model.GetJObject()
        }
        End Function

        Public Sub OnStored(msg As Stored) Implements IDBItem.OnStored
            ' The message must derive from DBItemMessageWithIDBase, or the cast throws
            ' InvalidCastException.
            CurrentID = DirectCast(msg, DBItemMessageWithIDBase).ID
            SetDataState(DataStates.Synched)
            ' Comes after Synched; if the flag was False, this registers the object and raises
            ' ModelReady.
            IsModelReady = True
        End Sub

        ''' <summary>
        ''' Builds ServiceObject instances for the DBItem infrastructure through the
        ''' DataModelProvider passed to its constructor.
        ''' </summary>
        Public Class Factory
            Inherits DBItemFactory(Of ServiceObject)

            Private _DataModelProvider As DataModelProvider

            Public Overrides Function CreateFaultyItem(info As FaultInformation) As ServiceObject
                ' A document that could not be loaded becomes a Missing object carrying the
                ' requested document ID.
                Return New ServiceObject.Missing(info.MissingDocumentID, _DataModelProvider)
            End Function

            Protected Overrides Function _FactoryFunction(doc As DocumentInfo) As ServiceObject
                ' The document's definition ID picks which object the provider creates, and SetDoc
                ' then loads the document into it.
                Dim newInst = _DataModelProvider.CreateServiceObjectNew(doc.CurrentID.DefinitionID)

                newInst.SetDoc(doc)

                Return newInst
            End Function

            Public Sub New(dataModelProvider As DataModelProvider)
                _DataModelProvider = dataModelProvider
            End Sub
        End Class

        ''' <summary>
        ''' Stands for an unavailable document: it uses DefinitionObject.Missing and reports the
        ''' requested ID through _GetID, since the constructor sets no CurrentID.
        ''' </summary>
        Public Class Missing
            Inherits ServiceObject

            Private _MissingID As String

            Protected Overrides Function _GetID() As String
                Return _MissingID
            End Function

            Public Sub New(id As String, dataModelProvider As DataModelProvider)
                MyBase.New(DefinitionObject.Missing, dataModelProvider)
                _MissingID = id
            End Sub
        End Class

        ''' <summary>
        ''' Built fresh on each call. Classes is always empty and DocumentStatus always Current,
        ''' whatever the stored document holds.
        ''' </summary>
        Public Function GetMetaInfo() As MetaInformationBase Implements IDBItem.GetMetaInfo
            Return New MetaInformationBase() With {
                .DefinitionID = Definition.ID,
                .DocumentID = _ObjectID,
                .Classes = New List(Of String),
                .DocumentStatus = DocumentStati.Current,
                .ProjectID = _DataModelProvider.Definition.OriginProjectID,
                .Version = _DataModelProvider.Definition.Version
                }
        End Function


        Public ReadOnly Property MetaInfo() As MetaInformation
            Get
                ' Nothing until a document has been loaded, or when its Info is not a
                ' MetaInformation.
                Return TryCast(_DocInfo?.Info, MetaInformation)
            End Get
        End Property


        Public ReadOnly Property UniqueModelKey As String Implements IDBItem.UniqueModelKey
            Get
                Return ID
            End Get
        End Property

        Public Function MatchValueAsync(path As String, value As String, matchType As MatchTypes, matchOptions As MatchOptions) As Task(Of Boolean) Implements IBoolMatchable.MatchValueAsync
            ' When no Field is found for path the answer is False; otherwise the field's
            ' definition decides how value and match type are compared.
            Dim f = GetChild(Of Field)(path)
            Dim result As Boolean
            If f IsNot Nothing Then
                result = f.Definition.Match(f.CurrentValue, value, matchType, matchOptions)
            Else
                result = False
            End If

            Return Task.FromResult(result)
        End Function

        ''' <summary>
        ''' The answer here does not depend on path: never empty. IsValidAsync below likewise always
        ''' answers valid.
        ''' </summary>
        Function IsEmptyAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsEmptyAsync
            Return Task.FromResult(False)
        End Function

        Function IsValidAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsValidAsync
            Return Task.FromResult(True)
        End Function

        Function IsOwnedAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsOwnedAsync
            Dim f = GetChild(Of Field)(path)
            Dim result As Boolean
            If f IsNot Nothing Then
                ' A field counts as owned when its value matches the shared OwnerID under
                ' Contains (OwnerID is one of its values).
                result = f.Definition.Match(f.CurrentValue, OwnerID, MatchTypes.Contains)
            Else
                result = False
            End If

            Return Task.FromResult(result)
        End Function

        Function MatchDefinition(definition As String) As Boolean Implements IBoolMatchable.MatchDefinition

            Return Me.Definition.IsLike(definition)

        End Function


        Function MadeByCurrentUser() As Boolean Implements IBoolMatchable.MadeByCurrentUser
            ' False when no document metadata is loaded; otherwise the stamp's user is compared
            ' with the shared CreatorID.
            Return (MetaInfo IsNot Nothing) AndAlso
               MetaInfo.Stamp.UserID = CreatorID
        End Function

        Function MadeByUser(userID As String) As Boolean Implements IBoolMatchable.MadeByUser
            Return (MetaInfo IsNot Nothing) AndAlso
               MetaInfo.Stamp.UserID = userID
        End Function

        Overloads Function Equals(other As ServiceObject) As Boolean Implements IEquatable(Of ServiceObject).Equals
            ' Identity is the document ID alone; model contents are not compared.
            Return other._ObjectID = _ObjectID
        End Function

        Function MatchDocumentStatus(intValue As Integer) As Boolean Implements IBoolMatchable.MatchDocumentStatus
            ' Compares against GetMetaInfo, so only the value of DocumentStati.Current matches.
            Return GetMetaInfo.DocumentStatus = intValue
        End Function

        Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
            ' Example: an object with ID "A" exports one definition element with Id="A" holding
            ' each child's elements in child order; each child must be a ServiceModelBase, or the
            ' cast throws.
            Dim d = GetDefinitionXElement()

            d.SetAttributeValue("Id", ID)
            d.Add(Children.Select(Function(Child) DirectCast(Child, ServiceModelBase).GetXelements(options)))

            Return {d}
        End Function

        Public Overrides Function GetXelements(options As XMLExportOptions) As IEnumerable(Of XElement)
            Return _GetXElements(options)
        End Function

        Public Function ToXml(options As XMLExportOptions) As String

            ' The export yields exactly one element, so First is the whole object.
            Return GetXelements(options).First.ToString
        End Function

        Public Overrides Function ToString() As String
            Return ID
        End Function


    End Class
End Namespace
