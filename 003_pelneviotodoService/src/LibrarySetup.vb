' Configures list views as XML-serializable behaviors. LibrarySetup bundles a view name, columns,
' groups, sorts, exports, statistics and a filter; each collection is created on demand and passed
' through Resolve before it is returned. CollectionBehaviorBase is the generic list holder used
' for those collections. WorkspaceContext tracks role and mode with change notification,
' StaticResourceProvider serves a fixed root definition, and FindRecursinator is a concrete
' RecursinatorBase with no added behavior.
Imports System.Xml


#Region "pelnevio todo Metadaten Framework"

Public Class CollectionBehaviorBase(Of T As Behaviors.LabeledBehaviorBase)
	Inherits Behaviors.LabeledBehaviorBase
	''' <summary>
	''' A shared constructor on a generic class runs once for each constructed type, so registration
	''' happens separately for every T used.
	''' </summary>
	Shared Sub New()
		Common.Utilities.XMLHelper.Register(Of CollectionBehaviorBase(Of T))(New Type() {GetType(CollectionBehaviorBase(Of T)), GetType(Behaviors.BehaviorBase)})
	End Sub

    Private _Items As BehaviorCollection(Of T)

	<System.Xml.Serialization.XmlElementAttribute("Item")> _
	Public Property Items() As BehaviorCollection(Of T)
		Get
			' Created on first read, so Items is never Nothing when read.
			If _Items Is Nothing Then _Items = New BehaviorCollection(Of T)
			Return _Items
		End Get
		Set
			_Items = Value
		End Set
	End Property
End Class

Public Class LibrarySetup
    Inherits Behaviors.LabeledBehaviorBase
    Implements IEqualityComparer(Of LibrarySetup)
    Shared Sub New()
       Common.Utilities.XMLHelper.Register(Of LibrarySetup)(New Type() {GetType(CollectionBehaviorBase(Of Behaviors.GroupDescriptionBase)),
                                                                         GetType(CollectionBehaviorBase(Of Behaviors.SortDescriptionBase)),
                                                                         GetType(Behaviors.BehaviorBase)})
    End Sub

    Private _ViewName As String
    ''' <summary>
    ''' Defaults to True, so a setup read from XML without this attribute keeps True.
    ''' </summary>
    Private _ShowActionColumn As Boolean = True
    Private _Groups As CollectionBehaviorBase(Of Behaviors.GroupDescriptionBase)
    Private _Columns As FieldCollection
    Private _Sorts As CollectionBehaviorBase(Of Behaviors.SortDescriptionBase)
    Private _XMLExports As CollectionBehaviorBase(Of XMLExportOptions)
    Private _Stats As CollectionBehaviorBase(Of Behaviors.StatSettings)
    Private _FilterExpression As Behaviors.ValueBehavior

    <Xml.Serialization.XmlAttribute()>
    Public Property ViewName() As String
        Get
            Return _ViewName
        End Get
        Set(ByVal value As String)
            _ViewName = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute()>
    Public Property ShowActionColumn() As Boolean
        Get
            Return _ShowActionColumn
        End Get
        Set(ByVal value As Boolean)
            _ShowActionColumn = value
        End Set
    End Property

    Public Property Groups() As CollectionBehaviorBase(Of Behaviors.GroupDescriptionBase)
        Get
            ' Created on first read, like the other collections. The getter hands back Resolve's
            ' result rather than the field itself, while the setter stores the value as given.
            ' Columns, Sorts, XMLExports and Stats follow the same pattern.
            If _Groups Is Nothing Then
                _Groups = New CollectionBehaviorBase(Of Behaviors.GroupDescriptionBase)
            End If
            Return _Groups.Resolve(Of CollectionBehaviorBase(Of Behaviors.GroupDescriptionBase))()
        End Get
        Set(ByVal value As CollectionBehaviorBase(Of Behaviors.GroupDescriptionBase))
            _Groups = value
        End Set
    End Property

    Public Property Columns() As FieldCollection
        Get
            If _Columns Is Nothing Then
                _Columns = New FieldCollection
            End If
            Return _Columns.Resolve(Of FieldCollection)()
        End Get
        Set(ByVal value As FieldCollection)
            _Columns = value
        End Set
    End Property

    Public Property Sorts() As CollectionBehaviorBase(Of Behaviors.SortDescriptionBase)
        Get
            If _Sorts Is Nothing Then
                _Sorts = New CollectionBehaviorBase(Of Behaviors.SortDescriptionBase)
            End If
            Return _Sorts.Resolve(Of CollectionBehaviorBase(Of Behaviors.SortDescriptionBase))()
        End Get
        Set(ByVal value As CollectionBehaviorBase(Of Behaviors.SortDescriptionBase))
            _Sorts = value
        End Set
    End Property


    Public Property XMLExports() As CollectionBehaviorBase(Of XMLExportOptions)
        Get
            If _XMLExports Is Nothing Then
                _XMLExports = New CollectionBehaviorBase(Of XMLExportOptions)
            End If
            Return _XMLExports.Resolve(Of CollectionBehaviorBase(Of XMLExportOptions))()
        End Get
        Set(ByVal value As CollectionBehaviorBase(Of XMLExportOptions))
            _XMLExports = value
        End Set
    End Property

    Property Stats() As CollectionBehaviorBase(Of Behaviors.StatSettings)
        Get
            If _Stats Is Nothing Then
                _Stats = New CollectionBehaviorBase(Of Behaviors.StatSettings)
            End If
            Return _Stats.Resolve(Of CollectionBehaviorBase(Of Behaviors.StatSettings))()
        End Get
        Set(ByVal value As CollectionBehaviorBase(Of Behaviors.StatSettings))
            _Stats = value
        End Set
    End Property

    ''' <summary>
    ''' Two setups are equal when their Key values are equal. Both arguments must be non-Nothing,
    ''' because x.Key is read without a check.
    ''' </summary>
    Function Equals(x As LibrarySetup, y As LibrarySetup) As Boolean Implements IEqualityComparer(Of LibrarySetup).Equals
        Return x.Key = y.Key
    End Function

    ''' <summary>
    ''' Hashes Key to match Equals, so setups with the same Key share a bucket in a HashSet or
    ''' Dictionary that uses this comparer.
    ''' </summary>
    Function GetHashCode(obj As LibrarySetup) As Integer Implements IEqualityComparer(Of LibrarySetup).GetHashCode
        Return obj.Key.GetHashCode
    End Function

    ''' <summary>
    ''' Recomputed from FilterExpression on every read through ValueBehavior.ResolveValue. Because
    ''' it is read-only, the XML serializer does not write it.
    ''' </summary>
    Public ReadOnly Property FleeFilter() As String
        Get
            Return Behaviors.ValueBehavior.ResolveValue(FilterExpression)
        End Get
    End Property

    Public Property FilterExpression() As Behaviors.ValueBehavior
        Get
            Return _FilterExpression
        End Get
        Set(ByVal value As Behaviors.ValueBehavior)
            _FilterExpression = value
        End Set
    End Property
End Class

Public Class WorkspaceContext
    Inherits GalaSoft.MvvmLight.ObservableObject
    ''' <summary>
    ''' True picks Developer and returns early; any other value picks Customer. WorkspaceMode stays
    ''' Undefined until it is set.
    ''' </summary>
    Public Sub New(hasDevAccess As Boolean)
        If hasDevAccess Then
            WorkspaceRole = WorkspaceRoles.Developer
            Return
        End If

        WorkspaceRole = WorkspaceRoles.Customer
    End Sub

    Private _WorkspaceMode As WorkspaceModes = WorkspaceModes.Undefined

    Public Property WorkspaceMode() As WorkspaceModes
        Get
            Return Me._WorkspaceMode
        End Get
        Set(ByVal value As WorkspaceModes)
            ' MvvmLight's Set writes the field and raises PropertyChanged only when the new value
            ' differs from the current one.
            [Set](Of WorkspaceModes)(Function() WorkspaceMode, Me._WorkspaceMode, value)
        End Set
    End Property

    Private _WorkspaceRole As WorkspaceRoles = WorkspaceRoles.Undefined

    Public Property WorkspaceRole() As WorkspaceRoles
        Get
            Return Me._WorkspaceRole
        End Get
        Set(ByVal value As WorkspaceRoles)
            [Set](Of WorkspaceRoles)(Function() WorkspaceRole, Me._WorkspaceRole, value)
        End Set
    End Property
End Class


Public Class StaticResourceProvider
    Implements IResourceProvider

    ''' <summary>
    ''' Always ready, because the root collection is given to the constructor.
    ''' </summary>
    Public ReadOnly Property DefinitionReady As Boolean Implements IResourceProvider.DefinitionReady
        Get
            Return True
        End Get
    End Property

    Private _RootDefinition As Definition.DefinitionCollection

    Public Sub New(rootDefinition As Definition.DefinitionCollection)
        _RootDefinition = rootDefinition
    End Sub


    ''' <summary>
    ''' Ignores useStaged and returns the collection passed to the constructor, which may be
    ''' Nothing.
    ''' </summary>
    Function RootDefinition(useStaged As Boolean) As Definition.DefinitionCollection Implements IResourceProvider.RootDefinition
        Return _RootDefinition
    End Function

    ''' <summary>
    ''' Returns an already completed task whose result is Nothing for any input.
    ''' </summary>
    Public Function GetResourceAsync(definitionWithSource As Definition.ResourceBase) As Threading.Tasks.Task(Of Definition.ResourceBase) Implements IResourceProvider.GetResourceAsync
        Return Threading.Tasks.Task.FromResult(Of Definition.ResourceBase)(Nothing)
    End Function

End Class

''' <summary>
''' Adds nothing to RecursinatorBase and exists as a concrete class that can be instantiated.
''' </summary>
Public Class FindRecursinator
    Inherits RecursinatorBase

End Class

#End Region
