''' <summary> This allows the definition of an arbitrary number of controls (dependency objects) in XAML.</summary>
Public Class XAMLList : Inherits CollectionBase
End Class
