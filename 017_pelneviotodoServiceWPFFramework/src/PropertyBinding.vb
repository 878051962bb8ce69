' Binding subclasses that are used as XAML markup extensions and expand a short key into a longer
' property path, all converting with the current culture. The CommandBinding classes point at
' fixed command paths on SourceViewObject. The PropertyBinding classes wrap a key in an indexer
' path such as Value[key].Value, with two-way mode for editing and one-way mode for display.
Imports System.Windows.Data

Public MustInherit Class PropertyBindingBase
    Inherits Windows.Data.Binding

    Public Sub New()
        ' assign property setters to current locale
        Me.ConverterCulture = System.Globalization.CultureInfo.CurrentCulture
    End Sub

    Public Sub New(path As String)
        MyBase.New(path)
        ' Each derived class calls this constructor, so the culture setting applies to all of
        ' them.
        Me.ConverterCulture = System.Globalization.CultureInfo.CurrentCulture
    End Sub
End Class

Namespace CommandBinding
Public Class [Edit]
    Inherits PropertyBindingBase

    Public Sub New()
        MyBase.New("SourceViewObject.OpenAndEditCommand")
    End Sub
End Class

Public Class [View]
    Inherits PropertyBindingBase

    Public Sub New()
        MyBase.New("SourceViewObject.OpenAndViewCommand")
    End Sub
End Class
End Namespace

Namespace PropertyBinding
Public Class Value
    Inherits PropertyBindingBase

    Public Sub New(path As String)
        ' For the key Title the path becomes Value[Title].Value; LostFocus writes an edit back
        ' when the control loses focus, not on every keystroke.
        MyBase.New(String.Format("Value[{0}].Value", path))
        Me.Mode = BindingMode.TwoWay
        Me.UpdateSourceTrigger = UpdateSourceTrigger.LostFocus
    End Sub
End Class

Public Class Text
    Inherits PropertyBindingBase

    Public Sub New(path As String)
        MyBase.New(String.Format("Value[{0}].FormattedValue", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class Model
    Inherits PropertyBindingBase

    Public Sub New(path As String)
        MyBase.New(String.Format("M[{0}]", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class Direct
    Inherits PropertyBindingBase

    Public Sub New(path As String)
        MyBase.New(String.Format("Value[{0}]", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class

Public Class Def
    Inherits PropertyBindingBase

    Public Sub New()
        ' The parameterless form binds to Definition.Label.
        MyClass.New("Label")
    End Sub

    Public Sub New(path As String)
        MyBase.New(String.Format("Definition.{0}", path))
        Me.Mode = BindingMode.OneWay
    End Sub
End Class
End Namespace
