' Base for all storable data objects, giving each one a lazily generated GUID as its ObjectID and
' unique model key. It also provides a default JSON form through GetData and a cached list of the
' types derived from it in its own assembly.
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Interfaces
Imports GalaSoft.MvvmLight
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

<Serializable()>
Public MustInherit Class GenericObjectBase
    Inherits ObservableObject
    Implements IGroupMember, IUniqueModel


    Friend MustOverride Function ProjectID() As String

    Friend MustOverride Function GetDefinitionID() As String

    Protected Sub New()
        MyBase.New()

    End Sub

    Public Property GroupsList As String = "" Implements IGroupMember.GroupsList

    Private _ObjectID As String
    <ComponentModel.Browsable(False)>
    Public Property ObjectID As String
        Get
            ' Nothing also compares equal to "" in Visual Basic, so both null and empty values get
            ' a new GUID the first time they are read.
            If _ObjectID = "" Then
                _ObjectID = Guid.NewGuid.ToString
            End If
            Return _ObjectID
        End Get
        Set(value As String)
            _ObjectID = value
        End Set
    End Property

    Public Overridable Function ClassVersion() As String
        Return "1.0"
    End Function

    Public Shared ReadOnly Property DerivedTypes As IEnumerable(Of Type)
        Get
            If _DerivedTypes Is Nothing Then
                ' Scanned once and cached for later calls.
                _DerivedTypes = Helpers.FindDerivedTypes(System.Reflection.Assembly.GetAssembly(GetType(GenericObjectBase)), GetType(GenericObjectBase))
            End If
            Return _DerivedTypes
        End Get
    End Property

    Private Shared _DerivedTypes As IEnumerable(Of Type)

    Public ReadOnly Property UniqueModelKey As String Implements Interfaces.IUniqueModel.UniqueModelKey
        Get
            Return ObjectID
        End Get
    End Property

    Protected Friend Overridable Function GetData() As JObject
        ' Serializes the runtime type with Json.NET and parses the text back into a JObject.
        Return JObject.Parse(JsonConvert.SerializeObject(Me))

    End Function


End Class
