' A row view model pairs an ArbitraryCustomerObject with script-generated data. The default
' indexer and the four typed wrappers read straight from GeneratedData by path. Value(fieldid)
' instead builds a DynamicExpression per field on first use and caches it. That lookup goes
' through _SourceLibrary, which only From sets, so a row has to pass through DynamicLibrary before
' Value is read.
Imports System.Runtime.CompilerServices
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ViewModel
Imports DynamicExpression = pelnevio.todoService.Common.DynamicExpression(Of pelnevio.todoService.WPFFramework.ViewModel.DynamicObject)
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.FieldDefinitions

Namespace ViewModel
   Public Class DynamicObject
      Inherits ConfirmableViewModelBase(Of ArbitraryCustomerObject)

      ''' <summary>
      ''' Set only by From. TryGetField reads its descriptor's fields.
      ''' </summary>
      Private _SourceLibrary As DynamicLibrary

      Public ReadOnly Property GeneratedData As DynamicPassthrough
      Private _DateValues As TypedValueWrapper(Of Date)

      Private _StringValues As TypedValueWrapper(Of String)
      Private _LongValues As TypedValueWrapper(Of Long)
      Private _DoubleValues As TypedValueWrapper(Of Double)

      Public Sub New(modelObject As ArbitraryCustomerObject, generatedData As Dynamic.DynamicObject)
         MyBase.New(modelObject, WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing)
         ' The lambdas read GeneratedData only when called, so assigning GeneratedData after them
         ' is fine as long as no wrapper is read before the constructor ends.
         _DateValues = New TypedValueWrapper(Of Date)(Function(s) Me.GeneratedData(s))
         _StringValues = New TypedValueWrapper(Of String)(Function(s) Me.GeneratedData(s))
         _LongValues = New TypedValueWrapper(Of Long)(Function(s) Me.GeneratedData(s))
         _DoubleValues = New TypedValueWrapper(Of Double)(Function(s) Me.GeneratedData(s))
         Me.GeneratedData = New DynamicPassthrough(generatedData)
      End Sub

      Friend Shared Function From(item As Object, dynamicLibrary As DynamicLibrary) As DynamicObject
         ' Nothing is created here: the item must already be a DynamicObject, or the cast throws.
         ' The same instance comes back with the library attached.
         Dim ret = DirectCast(item, DynamicObject)
         ret._SourceLibrary = dynamicLibrary
         Return ret
      End Function

      Default Public ReadOnly Property V(path As String) As Object
         Get
            Return GeneratedData(path)
         End Get
      End Property

      Public ReadOnly Property DateValues As TypedValueWrapper(Of DateTime)
         Get
            Return _DateValues
         End Get
      End Property

      Public ReadOnly Property StringValues As TypedValueWrapper(Of String)
         Get
            Return _StringValues
         End Get
      End Property

      Public ReadOnly Property LongValues As TypedValueWrapper(Of Long)
         Get
            Return _LongValues
         End Get
      End Property

      Public ReadOnly Property DoubleValues As TypedValueWrapper(Of Double)
         Get
            Return _DoubleValues
         End Get
      End Property

      ''' <summary>
      ''' One expression per field ID, created lazily by RegisterValue.
      ''' </summary>
      Private _Values As Dictionary(Of String, ObservableValueBase)
      Public ReadOnly Property Value(fieldid As String) As ObservableValueBase
         Get
            If _Values Is Nothing Then _Values = New Dictionary(Of String, ObservableValueBase)()
            If Not _Values.ContainsKey(fieldid) Then
               Return RegisterValue(fieldid)
            Else
               Return _Values(fieldid)
            End If
         End Get
      End Property

      Private Function RegisterValue(fieldid As String) As ObservableValueBase
         Dim field As DynamicFieldBase
         Try
            field = TryGetField(fieldid)
            If field Is Nothing Then
               ' This placeholder is not cached, so every read of an unknown field repeats the
               ' lookup.
               Return StaticValue.From("#Feld nicht gefunden")
            End If
            ' The path loses its first character, so "=a*2" becomes "a*2". Float fields fall back
            ' to 0.0 and text fields to "Nix". For any other field type nothing is stored, the
            ' read on the next lines throws, and the catch returns the error value.
            If TypeOf field Is DynamicFloatField Then
               _Values(fieldid) = New DynamicExpression(Me, CType(field, FieldDescription).Path.Substring(1), 0.0, "")
            ElseIf TypeOf field Is DynamicTextField Then
               _Values(fieldid) = New DynamicExpression(Me, CType(field, FieldDescription).Path.Substring(1), "Nix", "")
            End If
            Return _Values(fieldid)
         Catch ex As Exception
            Return StaticValue.From("#Fehler")
         End Try
      End Function

      Private Function TryGetField(fieldid As String) As DynamicFieldBase
         Dim ret As DynamicFieldBase = Nothing
         Try
            ret = CType(Enumerable.First(Of FieldDescriptionBase)(_SourceLibrary.MyDescriptor.Fields.Fields, Function(f) f.FieldID = fieldid), DynamicFieldBase)
         Catch ex As InvalidOperationException
            ' An unknown ID starting with "int" or "float" yields Nothing, giving the not-found
            ' value. Any other ID becomes an ad-hoc text field whose path is the ID with a leading
            ' "=", so the ID stays whole when that "=" is later dropped.
            If Not fieldid.StartsWith("int") AndAlso Not fieldid.StartsWith("float") Then
               Return New DynamicTextField With {
                  .Path = If(fieldid.StartsWith("="), fieldid, "=" & fieldid),
                  .FieldID = fieldid,
                  .Label = fieldid
                  }
            End If
         End Try
         Return ret
      End Function
   End Class

End Namespace
