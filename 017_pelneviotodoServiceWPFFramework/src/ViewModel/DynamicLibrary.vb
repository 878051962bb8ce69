' A library view model loads stored documents as ArbitraryCustomerObject models and runs a named
' script on each model to produce DynamicObject rows. It then exposes those rows to an Xceed
' DataGrid. The descriptor's field list drives the grid: item properties, grouping, ascending
' sorts, column titles and visibility, and sum statistics. GetViewSource builds the grid source on
' its first call and reads StatFunctions while doing so. Both results are kept for the life of the
' library, so later changes to the descriptor's fields do not reach an existing grid.
Imports System.ComponentModel
Imports System.Windows.Data
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters
Imports pelnevio.Common.WPFControls
Imports Xceed.Wpf.DataGrid
Imports Xceed.Wpf.DataGrid.Stats

Namespace ViewModel
   Public Class DynamicLibrary
      Inherits LibraryBase(Of ArbitraryCustomerObject, DynamicObject)
      Implements IDataGridPropertyProvider

      Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

      Public Sub New(desc As ViewModelDescriptorBase)
         MyBase.New(desc)
      End Sub

      Protected Overrides Function _GetDisplayName() As Task(Of String)
         Return Task.FromResult(FromDescriptor.Label)
      End Function

      Protected Overrides Function _GetDisplayIcon() As String
         Return FromDescriptor.IconName
      End Function

      ''' <summary>
      ''' The expression evaluates its values through this library. If the descriptor has no
      ''' expression, Nothing is returned unchanged.
      ''' </summary>
      Protected Overrides Function _GetExpression() As RootExpression
         Dim [single] = MyDescriptor.GetExpression
         If [single] IsNot Nothing Then
            [single].ValueProvider = Me
         End If
         Return [single]
      End Function

      ''' <summary>
      ''' Created on the first GetViewSource call and returned on every later call.
      ''' </summary>
      Private _GridView As DataGridCollectionViewSource
      Public Overrides Function GetViewSource() As CollectionViewSource
         If _GridView Is Nothing Then
            ' With automatic item properties off, the grid only sees the properties added below
            ' for the descriptor's dynamic fields.
            _GridView = New DataGridCollectionViewSource With {
               .AutoCreateItemProperties = False,
               .Source = Objects
            }
            ' Fields that are not DynamicFieldBase get no item property, grouping or sort.
            For Each itm In MyDescriptor.Fields.Fields
               If TypeOf itm Is DynamicFieldBase Then
                  Dim dfd = DirectCast(itm, DynamicFieldBase)

                  ' A path starting with "=" marks a computed field, bound through the row's Value
                  ' lookup by field ID. For example, field "f1" with path "=a*2" binds to
                  ' "Value[f1].Value". Any other path, such as "Amount", binds to
                  ' "GeneratedData.Amount", which the script's output provides.
                  Dim realPath As String = If(Left(dfd.Path, 1) = "=", $"Value[{itm.FieldID}].Value", $"GeneratedData.{dfd.Path}")
                  Dim dgip As New DataGridItemProperty(itm.FieldID, realPath, dfd.GetDataType)
                  _GridView.ItemProperties.Add(dgip)

                  ' Each grouping field adds one group level, nested in the order the fields are
                  ' listed.
                  If itm.IsGrouping Then
                     DirectCast(_GridView, CollectionViewSource).GroupDescriptions.Add(New DataGridGroupDescription(itm.FieldID))
                  End If

                  ' Only ascending sorting is set from field options. Several such fields sort by
                  ' priority in field order.
                  If itm.FieldOptions.HasFlag(FieldOptions.Asc) Then
                     DirectCast(_GridView, CollectionViewSource).SortDescriptions.Add(New SortDescription(itm.FieldID, ComponentModel.ListSortDirection.Ascending))
                  End If
               Else
                  Continue For
               End If
            Next
            ' With And mode, a row must pass every active column filter to be shown.
            _GridView.AutoFilterMode = AutoFilterMode.And

            ' Reading StatFunctions here builds its cached list if that has not happened yet.
            For Each sf In StatFunctions
               _GridView.StatFunctions.Add(sf)
            Next
         End If

         Return _GridView
      End Function

      ''' <summary>
      ''' Columns are matched to descriptor fields by FieldName. A column with no matching field
      ''' makes First throw; the catch logs a warning and moves on, so the remaining columns are
      ''' still fixed up.
      ''' </summary>
      Protected Overrides Sub _RectifyColumns(columns As ColumnCollection)
         For Each col In columns
            Try
               Dim atab As FieldDescriptionBase = Enumerable.First(Of FieldDescriptionBase)(MyDescriptor.Fields.Fields, Function(f) f.FieldID = col.FieldName)
               col.Title = atab.Label
               col.Visible = atab.ColumnVisible
               DynamicTemplateSelector.SetSelectorContext(col, atab)
            Catch ex As Exception
               ' The arguments are passed as a lambda, so the array is only built if the warning
               ' is actually logged.
               log.Warn(ex, "Error rectifying Column {0}", Function() New Object() {col.FieldName})
            End Try
         Next
      End Sub

      Public Function GetGroupDescription(field As String) As GroupDescription Implements IDataGridPropertyProvider.GetGroupDescription
         Throw New NotImplementedException()
      End Function

      Public Function SearchFilter(search As SearchPattern) As Predicate(Of Object) Implements IDataGridPropertyProvider.SearchFilter
         Throw New NotImplementedException()
      End Function

      Public Function Filter(o As Object) As Boolean Implements IDataGridPropertyProvider.Filter
         Throw New NotImplementedException()
      End Function

      Public Function RequestPropertiesAsync(properties As IEnumerable(Of String), Optional valueFeedback As Action(Of Object) = Nothing) As Task Implements IDataGridPropertyProvider.RequestPropertiesAsync
         Throw New NotImplementedException()
      End Function

      Public ReadOnly Property MyDescriptor As Descriptor
         Get
            ' Throws InvalidCastException if the library was created with a descriptor of another
            ' type.
            Return DirectCast(FromDescriptor, Descriptor)
         End Get
      End Property

      ''' <summary>
      ''' Gives the nested Descriptor the XML type name "DynamicLibrary", so serialized descriptors
      ''' do not depend on the nested class name.
      ''' </summary>
      <System.Xml.Serialization.XmlType("DynamicLibrary")>
      Public Class Descriptor
         Inherits LibraryDescriptorBase(Of DynamicLibrary)

         Public Sub New()
            MyBase.New()
         End Sub

      End Class

      ''' <summary>
      ''' The stored document as a generic customer object of its definition.
      ''' </summary>
      Protected Overrides Function _ModelFactory(document As Microsoft.Azure.Documents.Document) As ArbitraryCustomerObject
         ' The model's definition comes from the document's current ID, and the full document info
         ' is then loaded into the model.
         Dim info = pelnevio.Common.DBAccess.CosmosDBAccessProvider.DocInfoFromDocument(document)
         Dim model = New ArbitraryCustomerObject(info.CurrentID.DefinitionID)
         model.SetDoc(info)
         Return model
      End Function

      Protected Overrides Async Function _MakeViewsAsync(source As ArbitraryCustomerObject) As Task(Of IEnumerable(Of DynamicObject))
         ' In Visual Basic, Nothing compares equal to "", so both a missing and an empty script
         ' name throw here.
         If MyDescriptor.ViewGenerator = "" Then
            Throw New ArgumentNullException(NameOf(MyDescriptor.ViewGenerator))
         End If
         ' The script gets the model as its only argument.
         Dim v = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.CallAsync(MyDescriptor.ViewGenerator, {source})
         ' A script that returns Nothing yields no rows for this model.
         If v Is Nothing Then
            Return Enumerable.Empty(Of DynamicObject)()
         End If
         ' The result must be an IEnumerable whose items are already DynamicObject instances,
         ' otherwise From's cast fails. Select is lazy, so each row is tagged with this library
         ' only when the sequence is enumerated.
         Return DirectCast(v, IEnumerable).Cast(Of Object).Select(AddressOf From)
      End Function

      Public ReadOnly Property GetDataGridProperties As IEnumerable(Of TodoDataGridItemProperty) Implements IDataGridPropertyProvider.GetDataGridProperties
         Get
            Throw New NotImplementedException()
         End Get
      End Property

      ''' <summary>
      ''' Built on the first read of StatFunctions and reused afterwards.
      ''' </summary>
      Private _StatFunctions As List(Of StatFunction)
      Public ReadOnly Property StatFunctions As IList(Of StatFunction) Implements IDataGridPropertyProvider.StatFunctions
         Get
            If _StatFunctions Is Nothing Then
               _StatFunctions = New List(Of StatFunction)
               For Each field In MyDescriptor.Fields.Fields
                  ' Only the Sum option produces a function. For example, field "Amount" yields a
                  ' SumFunction named "sumAmount" over "Amount".
                  Select Case CType(field, FieldDescriptionBase).StatFunction
                     Case FieldDescriptionBase.StatFunctions.Sum
                        _StatFunctions.Add(New SumFunction("sum" & field.FieldID, field.FieldID))
                     Case Else
                        Continue For
                  End Select
               Next
            End If
            Return _StatFunctions
         End Get
      End Property

      Public ReadOnly Property FilterManager As AutoFilter Implements IDataGridPropertyProvider.FilterManager
         Get
            Throw New NotImplementedException
         End Get
      End Property

      Public Property FilterHandler As IRefreshable Implements IDataGridPropertyProvider.FilterHandler
         Get
            Throw New NotImplementedException
         End Get
         Set(value As IRefreshable)
            Throw New NotImplementedException
         End Set
      End Property

      Public Property SetupHandler As ILibrarySetupHandler Implements IDataGridPropertyProvider.SetupHandler

      ''' <summary>
      ''' Attaches this library to the row, which TryGetField needs in order to resolve field IDs.
      ''' </summary>
      Private Function From(Item As Object) As DynamicObject
         Return DynamicObject.From(Item, Me)
      End Function
   End Class

End Namespace
