''' <summary>
''' Declares delegates that filter items, give each item a numeric sort key, and build culture-aware
''' group entries per level.
''' </summary>
Public Module Delegates
  Public Delegate Function FilterDelegate(item As Object) As Boolean
  Public Delegate Function GroupDescriptionDelegate(item As Object, level As Integer, culture As Globalization.CultureInfo) As DynamicGroupEntry
  Public Delegate Function SortDelegate(item As Object) As Double
End Module
