' Two-way radio-button bindings that hand ToggleValue to a shared converter as its parameter; each
' subclass sets the converter for its value type in a shared constructor.
Imports System.Windows.Data

Namespace toggle
Public Class ToggleConverterBase(Of T)
    Inherits Binding

    ''' <summary>
    ''' The field is shared per closed generic type, so the converter set by Int belongs to
    ''' ToggleConverterBase(Of Integer) alone.
    ''' </summary>
    Protected Shared _Converter As mvvm.RadioButtonCheckedConverterBase(Of T)

    Public Property ToggleValue As Object
        Get
            Return Me.ConverterParameter
        End Get
        Set(value As Object)
            Me.ConverterParameter = value
        End Set
    End Property

    Public Sub New(path As String)
        MyBase.New(path)
        ' The field is read here; creating an Int runs its shared constructor first, so the field
        ' is already set.
        Me.Converter = _Converter
        ' PropertyChanged writes back as soon as a button is checked.
        Me.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Me.Mode = BindingMode.TwoWay
    End Sub
End Class

Public Class [Int]
    Inherits ToggleConverterBase(Of Integer)

    Shared Sub New()
        _Converter = New mvvm.RadioButtonCheckedConverterInt()
    End Sub

    Public Sub New(path As String)
        MyBase.New(path)
    End Sub
End Class
End Namespace
