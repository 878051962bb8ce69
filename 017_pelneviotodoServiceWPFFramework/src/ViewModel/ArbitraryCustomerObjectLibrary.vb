' Presents customer objects whose shape is defined by JSON field definitions in the library's
' descriptor. Filtering, grid item properties, column titles and visibility, and statistic
' functions all read the descriptor's JSONFields. Each stored object gets exactly one view, and
' that view carries the descriptor. GridView and StatFunctions are built on their first read and
' then cached, so later changes to the fields do not reach them. Most IDataGridPropertyProvider
' members return fixed answers, because the columns come from the JSON fields.
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.DataGrid.Stats
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.ViewModel.ViewModelBase

Namespace ViewModel
Public Class ArbitraryCustomerObjectLibrary
    Inherits GenericLibraryBase(Of ArbitraryCustomerObject.ArbitraryCustomerData, ArbitraryCustomerObject, ViewArbitraryCustomerObject)
    Implements IDataGridPropertyProvider

    ''' <summary>
    ''' Serialized under the XML type name ArbitraryLibrary; the library casts FromDescriptor to
    ''' this type wherever it needs the definition ID or the fields.
    ''' </summary>
    <XmlType("ArbitraryLibrary")>
    Shadows Class Descriptor
        Inherits LibraryDescriptorBase(Of ArbitraryCustomerObjectLibrary)

        ''' <summary>
        ''' Kept as the XML attribute ObjectType; it chooses the definition for new objects and for
        ''' the query expression built through _DefinitionID.
        ''' </summary>
        <XmlAttribute("ObjectType")>
        Public Property DefinitionID As String

        Public ReadOnly Property JSONFields As IEnumerable(Of JSONFieldBase)
            Get
                ' Only an exception raised while reaching the field set is caught here and gives
                ' an empty sequence; the casts run lazily as the caller enumerates, outside this
                ' Try.
                Try
                    If Fields IsNot Nothing AndAlso Fields.Fields IsNot Nothing Then
                        Return Fields.Fields.Select(Function(F) DirectCast(F, JSONFieldBase))
                    Else
                        Return Enumerable.Empty(Of JSONFieldBase)
                    End If
                Catch ex As Exception

                    Return Enumerable.Empty(Of JSONFieldBase)
                End Try

            End Get
        End Property

    End Class

    ''' <summary>
    ''' Used here only by _RectifyColumns, to log columns it could not set up.
    ''' </summary>
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' View objects are matched by their own QuickFilter against the descriptor's fields; any other
    ''' object falls back to the base filter.
    ''' </summary>
    Protected Overrides Function _ObjectFilterAsnyc(o As Object) As Task(Of Boolean)

        Dim match As Boolean
        Dim vOb = TryCast(o, ViewArbitraryCustomerObject)
        If vOb IsNot Nothing Then
            match = vOb.QuickFilter(DirectCast(FromDescriptor, Descriptor).JSONFields)
        Else
            Return MyBase._ObjectFilterAsnyc(o)
        End If

        Return Task.FromResult(match)

    End Function

    Protected Overrides Function _GetDisplayName() As Task(Of String)

        Return Task.FromResult(FromDescriptor.Label)
    End Function

    ''' <summary>
    ''' The descriptor is set on the view so the view can reach the field definitions.
    ''' </summary>
    Protected Overrides Function _MakeViewsAsync(source As ArbitraryCustomerObject) As Task(Of IEnumerable(Of ViewArbitraryCustomerObject))

        Dim view = New ViewArbitraryCustomerObject(source, Me.WorkspaceContext, Nothing) With
            {
                .LibraryDescriptor = DirectCast(Me.FromDescriptor, Descriptor)
            }

        Return Task.FromResult(Of IEnumerable(Of ViewArbitraryCustomerObject))({view})

    End Function

    ''' <summary>
    ''' In MvvmLight, the False argument is keepTargetAlive, so the command holds its execute target
    ''' weakly.
    ''' </summary>
    Public ReadOnly Property CreateNewCommand As ICommand = New RelayCommand(AddressOf CreateNewTemplateExecute, False)

    ''' <summary>
    ''' Builds an empty object of the descriptor's definition and shows it. It is not added to
    ''' Objects here, and unlike views from _MakeViewsAsync, its view gets no LibraryDescriptor.
    ''' </summary>
    Private Sub CreateNewTemplateExecute()

        Dim data = New ArbitraryCustomerObject(DirectCast(Me.FromDescriptor, Descriptor).DefinitionID)
        Dim vb = New ViewArbitraryCustomerObject(data, Me.WorkspaceContext, Nothing)


        WPFServiceLocator.CallIntoView(vb)


    End Sub

    ''' <summary>
    ''' Makes one DataGridItemProperty per JSON field, named by its field ID and bound through an
    ''' indexer path typed as DynamicValue; for example, field ID Amount gives the path
    ''' Value[Amount].
    ''' </summary>
    Public Function GetGridProperties() As IEnumerable(Of DataGridItemProperty)
        Dim props = New List(Of DataGridItemProperty)


        For Each j In DirectCast(FromDescriptor, Descriptor).JSONFields
            Dim valPath = $"Value[{j.FieldID}]"

            Dim prop = New DataGridItemProperty(j.FieldID, valPath, GetType(ViewArbitraryCustomerObject.DynamicValue))
            props.Add(prop)
        Next

        Return props

    End Function

    ''' <summary>
    ''' Group description is set first. If no JSON field has the column's field name, First throws,
    ''' the warning is logged, and the loop goes on with that column keeping its grouping but not
    ''' its title or visibility.
    ''' </summary>
    Protected Overrides Sub _RectifyColumns(source As ColumnCollection)

        For Each c In source

            Try
                c.GroupDescription = New ViewArbitraryCustomerObject.DynamicValue.DynamicValueGroupDescription(c.FieldName)

                Dim fld = DirectCast(FromDescriptor, Descriptor).JSONFields.First(Function(f) f.FieldID = c.FieldName)
                c.Title = fld.Label

                c.Visible = fld.ColumnVisible
            Catch ex As Exception
                log.Warn(ex, "Error assigning Default GroupDescription for {0}", Function() {c.FieldName})
            End Try

        Next

    End Sub

    Private _GridView As ICollectionView

    Public ReadOnly Property GridView As ICollectionView
        Get
            ' Automatic item properties are turned off, so the view exposes only the JSON-field
            ' properties.
            If _GridView Is Nothing Then

                Dim cvs As New DataGridCollectionViewSource
                cvs.AutoCreateItemProperties = False
                cvs.Source = Objects

                For Each prop In GetGridProperties()
                    cvs.ItemProperties.Add(prop)
                Next

                _GridView = cvs.View

            End If

            Return _GridView
        End Get
    End Property

    ''' <summary>
    ''' Makes the same test as _ObjectFilterAsnyc, but synchronously, and lets objects that are not
    ''' views pass instead of sending them to a base filter.
    ''' </summary>
    Private Function QuickFilter(obj As Object) As Boolean

        Dim match = True

        Dim vOb = TryCast(obj, ViewArbitraryCustomerObject)
        If vOb IsNot Nothing Then
            match = vOb.QuickFilter(DirectCast(FromDescriptor, Descriptor).JSONFields)
        End If

        Return match

    End Function

    ''' <summary>
    ''' GenericLibraryBase builds its query expression from this ID.
    ''' </summary>
    Protected Overrides Function _DefinitionID() As String

        Return DirectCast(FromDescriptor, Descriptor).DefinitionID
    End Function

    Public Sub New(desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(desc)

    End Sub

    Private _StatFunctions As List(Of StatFunction)

    ReadOnly Property StatFunctions As IList(Of StatFunction) Implements IDataGridPropertyProvider.StatFunctions
        Get

            ' Adds a sum function named "sum" plus the field ID for each field whose StatFunction
            ' is Sum; for example, field Total gives sumTotal. Other settings add nothing.
            If _StatFunctions Is Nothing Then
                _StatFunctions = New List(Of StatFunction)

                For Each d In DirectCast(FromDescriptor, Descriptor).JSONFields

                    Select Case d.StatFunction
                        Case FieldDescriptionBase.StatFunctions.Sum
                            _StatFunctions.Add(New pelnevio.Common.WPFControls.ObservableValueSumFunction("sum" & d.FieldID, d.FieldID))
                        Case Else

                    End Select

                Next


            End If

            Return _StatFunctions

        End Get
    End Property

    Property SetupHandler As ILibrarySetupHandler Implements IDataGridPropertyProvider.SetupHandler

    ' The grid of this library takes its columns and filters from the JSON fields of its view
    ' (ViewArbitraryCustomerObject), not from grid properties, so the provider's other members
    ' hand back what the library has: no extra properties, the quick filter and no column filters.
    Public ReadOnly Property GetDataGridProperties As IEnumerable(Of TodoDataGridItemProperty) Implements IDataGridPropertyProvider.GetDataGridProperties
        Get
            Return Enumerable.Empty(Of TodoDataGridItemProperty)
        End Get
    End Property

    Public Function GetGroupDescription(field As String) As GroupDescription Implements IDataGridPropertyProvider.GetGroupDescription
        Return New DataGridGroupDescription(field)
    End Function

    Public Function SearchFilter(search As pelnevio.Common.Utilities.SearchPattern) As Predicate(Of Object) Implements IDataGridPropertyProvider.SearchFilter
        ' A null pattern lets everything pass, as do objects that are not views; a view passes
        ' only when Matches returns a count above zero.
        Return Function(o) search Is Nothing OrElse Not TypeOf o Is ViewArbitraryCustomerObject OrElse DirectCast(o, ViewArbitraryCustomerObject).Matches(search) > 0
    End Function

    Public Function Filter(o As Object) As Boolean Implements IDataGridPropertyProvider.Filter
        ' Accepts only view objects, whatever their field values.
        Return TypeOf o Is ViewArbitraryCustomerObject
    End Function

    Public ReadOnly Property FilterManager As AutoFilters.AutoFilter Implements IDataGridPropertyProvider.FilterManager

    ''' <summary>
    ''' Nothing is fetched, and valueFeedback is not called here, because values already sit on each
    ''' view.
    ''' </summary>
    Public Function RequestPropertiesAsync(properties As IEnumerable(Of String), Optional valueFeedback As Action(Of Object) = Nothing) As Task Implements IDataGridPropertyProvider.RequestPropertiesAsync
        Return Task.CompletedTask
    End Function

    Property FilterHandler As pelnevio.todoService.Common.ViewModel.IRefreshable Implements IDataGridPropertyProvider.FilterHandler

End Class
End Namespace
