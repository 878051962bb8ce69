' Presents a weighted integer choice to a WPF view. Each ViewSingleWeightedChoice pairs a value
' choice with an optional weight choice, and WeightedChoiceList holds these for one definition and
' source value. WeightWrapper exposes each weight as a checkable item. Checking or unchecking a
' wrapper rewrites the owning choice's WeightChoice, and Update then refreshes every wrapper's
' IsSelected and commits the source value. GetModel turns the selected choices back into a
' SingleChoice by parsing their ChoiceValue strings, and the list constructor goes the other way,
' copying weights from model items onto matching entries.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Definition.DefinitionIntegerMultiWeighted

Namespace ViewModel
Public Class ViewSingleWeightedChoice
  Inherits ObservableObject
  Implements IEquatable(Of ViewSingleWeightedChoice)
  Implements pelnevio.Common.Utilities.ICompareConvertible(Of Integer)

  Private _WrappedWeights As List(Of WeightWrapper)
  Public ReadOnly Property WrappedWeights As IEnumerable(Of WeightWrapper)
    Get
      ' The list is built once, on first read. The weight "0" is left out because unchecking a
      ' wrapper sets that choice, so it stands for no weight. Example: entries "0", "1" and "2"
      ' give wrappers for "1" and "2" only.
      If _WrappedWeights Is Nothing Then _WrappedWeights = (From Entry In Collection.Definition.Weights.Entries Where Entry.ChoiceValue <> "0" Select New WeightWrapper(Entry, Me)).ToList
      Return _WrappedWeights
    End Get
  End Property

  ''' <summary>
  ''' Needs Collection and its SourceValue to be set. Every wrapper recomputes IsSelected from the
  ''' current WeightChoice before the change is committed.
  ''' </summary>
  Public Sub Update()
    For Each w In WrappedWeights
      w.RaiseChanged()
    Next
    Collection.SourceValue.Commit()
  End Sub

  Public Sub New(col As WeightedChoiceList)
    _Collection = col
  End Sub

  Public ReadOnly Property Value As Long
    Get
      ' Throws if ValueChoice is Nothing, because GetModel then returns Nothing.
      Return GetModel.Value
    End Get
  End Property

  Public Sub New(col As WeightedChoiceList, val As DefinitionChoiceBase, weight As DefinitionChoiceBase)
    Me.New(col)
    Me.ValueChoice = val
    _WeightChoice = weight
  End Sub

  Public Sub New(col As WeightedChoiceList, modelValue As DefinitionIntegerMultiWeighted.SingleChoice)
    ' Resolves both choices by turning the model numbers into strings. For example, Value 3 and
    ' Weight 1 look up "3" and "1".
    Me.New(col, DirectCast(col.Definition, DefinitionFieldBase).Choices.GetChoiceByValue(modelValue.Value.ToString), col.Definition.Weights.GetChoiceByValue(modelValue.Weight.ToString))
  End Sub

  Public Property ValueChoice As DefinitionChoiceBase

  Private _WeightChoice As DefinitionChoiceBase
  Public Property WeightChoice As DefinitionChoiceBase
    Get
      Return _WeightChoice
    End Get
    Set
      MyBase.Set(Of DefinitionChoiceBase)(Function() WeightChoice, _WeightChoice, Value)
    End Set
  End Property

  Private _Collection As WeightedChoiceList
  Public ReadOnly Property Collection As WeightedChoiceList
    Get
      Return _Collection
    End Get
  End Property

  Public Shared Function EmptyChoice(val As pelnevio.todoService.DefinitionChoiceBase) As ViewSingleWeightedChoice
    Return New ViewSingleWeightedChoice(Nothing, val, Nothing)
  End Function

  ''' <summary>
  ''' Parses the ChoiceValue strings as Long, so non-numeric values throw. Weight keeps its default
  ''' when no weight choice is set. Example: "5" and "2" give Value 5 and Weight 2.
  ''' </summary>
  Public Function GetModel() As SingleChoice
    Dim returnChoice = New Definition.DefinitionIntegerMultiWeighted.SingleChoice
    If ValueChoice Is Nothing Then
      Return Nothing
    ElseIf WeightChoice Is Nothing Then
      Return New Definition.DefinitionIntegerMultiWeighted.SingleChoice With {.Value = Long.Parse(ValueChoice.ChoiceValue)}
    Else
      Return New Definition.DefinitionIntegerMultiWeighted.SingleChoice With {.Value = Long.Parse(ValueChoice.ChoiceValue), .Weight = Long.Parse(WeightChoice.ChoiceValue)}
    End If
  End Function

  ''' <summary>
  ''' An argument that is not a ViewSingleWeightedChoice, or Nothing, makes EqualsMe throw, and the
  ''' method then falls back to the base comparison.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    Try
      Return EqualsMe(obj)
    Catch ex As Exception
    End Try
    Return MyBase.Equals(obj)
  End Function

  ''' <summary>
  ''' Two choices are equal only when both have a ChoiceValue and the strings match; weights are
  ''' ignored.
  ''' </summary>
  Public Function EqualsMe(other As ViewSingleWeightedChoice) As Boolean
    If other.ValueChoice IsNot Nothing AndAlso other.ValueChoice.ChoiceValue IsNot Nothing AndAlso ValueChoice IsNot Nothing AndAlso ValueChoice.ChoiceValue IsNot Nothing Then
      Return other.ValueChoice.ChoiceValue = ValueChoice.ChoiceValue
    End If
    Return False
  End Function

  Private Function IEquatable_Equals(other As ViewSingleWeightedChoice) As Boolean Implements IEquatable(Of ViewSingleWeightedChoice).Equals
    Return EqualsMe(other)
  End Function

  Public Function ConvertTo() As Integer Implements pelnevio.Common.Utilities.ICompareConvertible(Of Integer).ConvertTo
    Return Integer.Parse(ValueChoice.ChoiceValue)
  End Function
End Class

Partial Public Class WeightedChoiceList
  Inherits ComparableCollection(Of ViewSingleWeightedChoice, Long)

  Private Shared Shadows ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

  Private _Definition As DefinitionIntegerMultiWeighted
  Public ReadOnly Property Definition As DefinitionIntegerMultiWeighted
    Get
      Return _Definition
    End Get
  End Property

  Private _SourceValue As ViewServiceValueIntChoiceWeightedList
  Public ReadOnly Property SourceValue As ViewServiceValueIntChoiceWeightedList
    Get
      Return _SourceValue
    End Get
  End Property

  Public Sub New(sourceValue As ViewServiceValueIntChoiceWeightedList, items As IEnumerable(Of DefinitionIntegerMultiWeighted.SingleChoice))
    Me.New(sourceValue.Definition)
    _SourceValue = sourceValue
    For Each itm In items
      Dim vsc = New ViewSingleWeightedChoice(Me, itm)
      ' IndexOf finds the existing entry equal to the new one, meaning the entry with the same
      ' ChoiceValue. Only that entry's weight is copied, so no entries are added here.
      Me(IndexOf(vsc)).WeightChoice = vsc.WeightChoice
    Next
  End Sub

End Class

Public Class WeightWrapper
  Inherits GalaSoft.MvvmLight.ObservableObject

  Public ReadOnly Property Weight As DefinitionChoiceBase

  Private _Source As ViewSingleWeightedChoice
  Public ReadOnly Property Source As ViewSingleWeightedChoice
    Get
      Return _Source
    End Get
  End Property

  Public Sub New(weight As DefinitionChoiceBase, source As ViewSingleWeightedChoice)
    _Weight = weight
    _Source = source
    ' Reads source.WeightChoice.ChoiceValue when the source has a weight choice.
    RaiseChanged()
  End Sub

  Private _IsSelected As Boolean
  Public Property IsSelected As Boolean
    Get
      Return _IsSelected
    End Get
    Set
      ' The setter never stores _IsSelected itself. Source.Update recomputes it for this wrapper
      ' and every sibling, so checking one weight unchecks the others.
      If Value Then
        Source.WeightChoice = Weight
      Else
        Source.WeightChoice = Source.Collection.Definition.Weights.GetChoiceByValue("0")
      End If
      Source.Update()
    End Set
  End Property

  Public Sub RaiseChanged()
    ' Set raises PropertyChanged for IsSelected only when the computed value differs from the
    ' stored one.
    MyBase.Set(Of Boolean)(Function() IsSelected, _IsSelected, Source.WeightChoice IsNot Nothing AndAlso Source.WeightChoice.ChoiceValue = Weight.ChoiceValue)
  End Sub

End Class
End Namespace
