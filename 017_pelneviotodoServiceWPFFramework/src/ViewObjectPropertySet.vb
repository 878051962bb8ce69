' Builds the set of field names that a view can show for one or several object definitions, and
' adds two WPF helpers. ViewObjectPropertySet flattens each definition into FieldWrapper entries.
' It walks into content groups and into the single subobject named by subobjectPath. With several
' definitions it keeps only the fields common to all of them, using its own DirectPath comparer.
' ViewPropertyGroupDescription groups data grid rows by the formatted text of observable values.
' ObjectItem accepts a string key as DataContext, shows a loading stub and swaps in the looked-up
' object when the lookup finishes.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.DataGrid
Imports pelnevio.todoService
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Utilities

''' <summary>
''' The class is its own equality comparer, so the field set treats wrappers with the same
''' DirectPath as one field.
''' </summary>
Public Class ViewObjectPropertySet
    Implements IEqualityComparer(Of ViewObjectPropertySet.FieldWrapper)


    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)


    Private _SourceDefinition As DefinitionObject

    Private _SourceDefinitions As IEnumerable(Of DefinitionObject)

    Private _Fields As HashSet(Of FieldWrapper)

    ''' <summary>
    ''' A null definition leaves the set empty.
    ''' </summary>
    Private Sub New(sourceDefinition As DefinitionObject, subobjectPath As String)
        Me._SourceDefinition = sourceDefinition
        Me._Fields = New HashSet(Of FieldWrapper)(Me)

        If sourceDefinition IsNot Nothing Then
            Me._Fields.UnionWith(Me.GetFieldsFromDefinition(sourceDefinition, subobjectPath))
        End If
    End Sub

    Private Sub New(sourceDefinitions As IEnumerable(Of DefinitionObject), subobjectPath As String)
        Me._SourceDefinitions = sourceDefinitions
        Me._Fields = New HashSet(Of FieldWrapper)(Me)

        If Me._SourceDefinitions IsNot Nothing Then
            Try

                ' The first definition seeds the set and each later one intersects it, so only
                ' fields present in every definition remain; for example {a, b, c} and {b, c, d}
                ' leave {b, c}. IntersectWith keeps the seeded wrappers, so IsSubField comes from
                ' the first definition.
                For Each fw In Me.GetFieldsFromDefinition(Me._SourceDefinitions.First, subobjectPath)
                    Me._Fields.Add(fw)
                Next

                For Each def In Me._SourceDefinitions.Skip(1)
                    Dim fields = Me.GetFieldsFromDefinition(def, subobjectPath)
                    Me._Fields.IntersectWith(fields)
                Next
            Catch ex As Exception
                log.Warn(ex, $"Error while Creating ViewObjectPropertySet", Nothing)
            End Try
        End If
    End Sub


    Public Shared Function FromSourceDefinitions(sourceDefinitions As IEnumerable(Of DefinitionObject), subobjectPath As String) As ViewObjectPropertySet

        ' Exactly one definition takes the single-definition path. None or several take the
        ' intersecting path, where an empty sequence ends in the logged exception and an empty
        ' set.
        If sourceDefinitions.Count = 1 Then
            Return New ViewObjectPropertySet(sourceDefinitions.First, subobjectPath)
        Else
            Return New ViewObjectPropertySet(sourceDefinitions, subobjectPath)
        End If

    End Function

    ''' <summary>
    ''' Fields are wrapped directly and content groups are searched recursively with the current
    ''' flag. Only the subobject whose ID equals subobjectPath is entered, and its fields are marked
    ''' as subfields; all other items are skipped.
    ''' </summary>
    Private Function GetFieldsFromDefinition(def As DefinitionWithItems, subobjectPath As String, Optional isSubObject As Boolean = False) As IEnumerable(Of FieldWrapper)
        Dim l As New List(Of FieldWrapper)

        For Each item In def.Items

            If TypeOf item Is DefinitionFieldBase Then
                Call l.Add(New FieldWrapper(DirectCast(item, DefinitionFieldBase), isSubObject))

            ElseIf TypeOf item Is DefinitionContentGroup Then
                Call l.AddRange(Me.GetFieldsFromDefinition(DirectCast(item, DefinitionContentGroup), subobjectPath, isSubObject))

            ElseIf TypeOf item Is DefinitionSubObject AndAlso item.ID = subobjectPath Then
                Call l.AddRange(Me.GetFieldsFromDefinition(DirectCast(item, DefinitionSubObject), subobjectPath, True))

            End If

        Next

        Return l
    End Function

    ''' <summary>
    ''' Duplicates are judged by DirectPath, while ViewObjectProperties emits IDs.
    ''' </summary>
    Public Overloads Function Equals(x As FieldWrapper, y As FieldWrapper) As Boolean Implements IEqualityComparer(Of FieldWrapper).Equals
        Return x.Field.DirectPath = y.Field.DirectPath
    End Function

    Public Overloads Function GetHashCode(obj As FieldWrapper) As Integer Implements IEqualityComparer(Of FieldWrapper).GetHashCode
        Return obj.Field.DirectPath.GetHashCode()
    End Function

    Public ReadOnly Property ViewObjectProperties As IEnumerable(Of String)
        Get
            ' The projection is lazy, so each enumeration reads the set as it is at that moment.
            Return Me._Fields.Select(Function(fw) fw.GetPath)
        End Get
    End Property

    Public Class FieldWrapper
        Public ReadOnly Field As DefinitionFieldBase
        Public ReadOnly IsSubField As Boolean

        Public Sub New(field As DefinitionFieldBase, isSubField As Boolean)
            Me.Field = field
            Me.IsSubField = isSubField
        End Sub

        ''' <summary>
        ''' Subfields get a leading dash; for example, a subobject field with ID Street yields
        ''' -Street.
        ''' </summary>
        Public Function GetPath() As String
            If Me.IsSubField Then
                Return "-" & Me.Field.ID
            Else
                Return Me.Field.ID
            End If
        End Function
    End Class

End Class

Public Class ViewPropertyGroupDescription
    Inherits DataGridGroupDescription

    Public Sub New()
        MyBase.New
    End Sub


    Public Sub New(propertyName as String)
        MyBase.New(propertyName)
    End Sub

    ''' <summary>
    ''' When the group value is an ObservableValueBase, rows are grouped by its FormattedValue
    ''' rather than by the wrapper object; any other value is returned as the base produces it.
    ''' </summary>
    Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As CultureInfo) As Object
        Dim rawResult = MyBase.GroupNameFromItem(item, level, culture)

        Try
            If TypeOf rawResult is ObservableValueBase Then
                Return DirectCast(rawResult, ObservableValueBase).FormattedValue
            End If

        Catch e As InvalidCastException

        End Try


        Return rawResult
    End Function
End Class

Public Class ObjectItem
    Inherits Control


    ''' <summary>
    ''' Points the default style key at ObjectItem so the theme style defined for this type is
    ''' applied.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ObjectItem), New FrameworkPropertyMetadata(GetType(ObjectItem)))
    End Sub

    ''' <summary>
    ''' Placeholder DataContext whose DisplayName shows a loading text while the real object is
    ''' looked up.
    ''' </summary>
    Public Class Stub
        Public ReadOnly Property DisplayName As New StaticValue(Of String)("Wird geladen...")

    End Class

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' A string DataContext is taken as a lookup key. The lookup starts first, then the Stub
    ''' replaces the string. That assignment raises this handler again, but the Stub is not a
    ''' string, so no second lookup follows.
    ''' </summary>
    Private Sub ObjectItem_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf e.NewValue Is String Then
            ' Display Item Stub
            TodoServiceLocator.GetService(Of ObjectLookupService).Lookup(CType(e.NewValue, String)) _
                .ContinueWith(AddressOf ObjectLoaded)

            DataContext = New Stub
        End If
    End Sub

    ''' <summary>
    ''' The continuation may run off the UI thread, so the loaded object is assigned through the
    ''' dispatcher; a faulted lookup leaves the Stub showing.
    ''' </summary>
    Private Sub ObjectLoaded(obj As Task(Of ViewModel.ViewServiceObject))
        If obj.IsCompleted AndAlso Not obj.IsFaulted Then
            GalaSoft.MvvmLight.Threading.DispatcherHelper.CheckBeginInvokeOnUI(Sub()
                                                                                   Me.DataContext = obj.Result
                                                                               End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Hidden unless set, while ShowViewButton below defaults to shown.
    ''' </summary>
    Public Shared ReadOnly ShowDeleteButtonProperty As DependencyProperty =
                           DependencyProperty.Register("ShowDeleteButton", GetType(Boolean), GetType(ObjectItem), New PropertyMetadata(False))

    Public Property ShowDeleteButton As Boolean
        Get
            Return GetValue(ShowDeleteButtonProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowDeleteButtonProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowViewButtonProperty As DependencyProperty =
                           DependencyProperty.Register("ShowViewButton", GetType(Boolean), GetType(ObjectItem), New PropertyMetadata(True))

    Public Property ShowViewButton As Boolean
        Get
            Return GetValue(ShowViewButtonProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowViewButtonProperty, value)
        End Set
    End Property
End Class
