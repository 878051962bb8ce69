' Code-behind for a XAML user control that exposes ItemsSource and SelectedValue as plain
' dependency properties, with no change callbacks, for its markup to bind to. Selection(Of TKey)
' is a list of key/label pairs suited to ItemsSource, built either with SelectionFactory or by
' chaining Pair.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for SelectionGroup.xaml
''' </summary>
Partial Public Class SelectionGroup
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(SelectionGroup), New PropertyMetadata(Nothing))
    Public Shared ReadOnly SelectedValueProperty As DependencyProperty = DependencyProperty.Register("SelectedValue", GetType(Object), GetType(SelectionGroup), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Each argument must be a two-element Object array holding a key and a label: element 0 is
    ''' converted to TKey, and element 1 is turned into text with ToString. SelectionFactory(Of
    ''' Integer)({1, "One"}, {2, "Two"}) gives two pairs in that order, and duplicate keys are kept.
    ''' </summary>
    Public Shared Function SelectionFactory(Of TKey)(ParamArray pairs() As Object) As Selection(Of TKey)
        Dim Ret As New Selection(Of TKey)

        For Each CurrObj In pairs
            Dim currTkey As TKey = DirectCast(CurrObj, Object())(0)
            Dim currString As String = DirectCast(CurrObj, Object())(1).ToString
            Ret.Add(New KeyValuePair(Of TKey, String)(currTkey, currString))
        Next

        Return Ret
    End Function

    Public Class Selection(Of TKey)
        Inherits List(Of KeyValuePair(Of TKey, String))

        ''' <summary>
        ''' Returns the same list, so calls chain: New Selection(Of Integer)().Pair(1,
        ''' "One").Pair(2, "Two").
        ''' </summary>
        Public Function Pair(key As TKey, value As String) As Selection(Of TKey)
            Add(New KeyValuePair(Of TKey, String)(key, value))
            Return Me
        End Function

    End Class

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Public Property ItemsSource() As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedValue() As Object
        Get
            Return GetValue(SelectedValueProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedValueProperty, value)
        End Set
    End Property
End Class
