''' <summary>
''' Base for ItemsControls that let the user pick one value of an enum bound to SelectedValue. The
''' first non-null SelectedValue builds an EnumCollection of wrappers for that enum type as
''' ItemsSource. Each wrapper's IsSelected reads and writes the collection's SelectedValue, whose
''' setter notifies every wrapper and calls back into the control through SetCurrentValue. Later
''' SelectedValue changes are pushed into the existing collection by reflection, and the equality
''' check there stops the loop between control and collection.
''' </summary>
Public MustInherit Class EnumSelectorBase
    Inherits ItemsControl

    Public Property SelectedValue As Object
        Get
            Return Me.GetValue(SelectedValueProperty)
        End Get
        Set(value As Object)
            Me.SetValue(SelectedValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelectedValueProperty As DependencyProperty =
            DependencyProperty.Register("SelectedValue", GetType(Object), GetType(EnumSelectorBase),
                                        New PropertyMetadata(AddressOf SelectedValueChanged))

    ''' <summary>
    ''' Null values are ignored, so clearing SelectedValue leaves the current items and their
    ''' selection unchanged.
    ''' </summary>
    Protected Shared Sub SelectedValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If e.NewValue IsNot Nothing Then
            Dim me_ = TryCast(d, EnumSelectorBase)
            If e.NewValue IsNot Nothing Then me_.GenerateItems(e.NewValue)
            me_ = Nothing
        End If
    End Sub

    Protected Sub New()
        OnlyBrowsable = False
    End Sub

    Public Property OnlyBrowsable As Boolean

    Private Sub GenerateItems(fromValue As Object)
        Dim valueType As Type = fromValue.GetType

        ' The enum type is only known at runtime, so EnumCollection(Of T) is closed over it by
        ' reflection and built with the current value and OnItemsSelectedValueChanged as its
        ' callback. A reference-type value fails the Structure constraint, and MakeGenericType
        ' throws.
        If ItemsSource Is Nothing Then
            Dim enumCollectionType As Type = GetType(EnumCollection(Of )).MakeGenericType(valueType)
            ItemsSource = DirectCast(Activator.CreateInstance(enumCollectionType, fromValue, New Action(Of Object)(AddressOf OnItemsSelectedValueChanged)), IList)
        Else
            ' An existing ItemsSource is updated only when it exposes a SelectedValue of exactly
            ' the value's type and holds a different value. E.g. the user checks a wrapper, the
            ' collection calls back, and SetCurrentValue re-enters here with the value the
            ' collection already has, so Equals ends the round trip.
            Dim selectedProperty = ItemsSource.GetType.GetProperty("SelectedValue")
            If selectedProperty IsNot Nothing AndAlso selectedProperty.PropertyType Is valueType AndAlso
                    Not fromValue.Equals(selectedProperty.GetValue(ItemsSource, Nothing)) Then
                selectedProperty.SetValue(ItemsSource, fromValue, Nothing)
            End If
        End If
    End Sub

    Private Sub OnItemsSelectedValueChanged(value As Object)
        ' SetCurrentValue changes the value without replacing a binding on SelectedValue, so a
        ' two-way binding still pushes the user's choice to its source.
        SetCurrentValue(SelectedValueProperty, value)
    End Sub

    ''' <summary>
    ''' List of wrappers for the enum's values plus the single selected value they all consult; it
    ''' is the ItemsSource the item templates bind to.
    ''' </summary>
    Public Class EnumCollection(Of T As Structure)
        Inherits List(Of EnumWrapper(Of T))

        Public Property SelectedValue As T
            Get
                Return _SelectedValue
            End Get
            Set(value As T)
                _SelectedValue = value
                ' Every wrapper raises IsSelected changed, since both the old and the new selected
                ' item must refresh and the setter does not track which one was old.
                For Each item As EnumWrapper(Of T) In Me
                    item.RaiseSelectedChanged()
                Next
                If _OnSelectedValueChanged IsNot Nothing Then _OnSelectedValueChanged.Invoke(value)
            End Set
        End Property
        Private _SelectedValue As T
        Private _OnSelectedValueChanged As Action(Of Object)

        Sub New(selectedValue As T, onSelectedValueChanged As Action(Of Object))
            ' Chaining first means the initial SelectedValue assignment in the other constructor
            ' runs before the callback is stored, so building the collection does not call back
            ' into the control.
            Me.New(selectedValue)
            _OnSelectedValueChanged = onSelectedValueChanged
        End Sub


        Sub New(selectedValue As T)
            ' Always builds only browsable values; values whose BrowsableAttribute is False are
            ' left out.
            Generate(True)
            Me.SelectedValue = selectedValue
        End Sub

        Private Sub Generate(onlyBrowsable As Boolean)
            For Each val As T In EnumsNET.Enums.GetValuesUnsafe(Of T)()
                ' Each wrapper gets delegates to this collection's getter and setter, so wrappers
                ' hold no selection state of their own.
                Dim wrapper = New EnumWrapper(Of T)(val, AddressOf GetSelectedValue, AddressOf SetSelectedValue)
                If wrapper.IsBrowsable OrElse Not onlyBrowsable Then Me.Add(wrapper)
            Next
        End Sub

        Private Function GetSelectedValue(arg As T) As Boolean
            Return SelectedValue.Equals(arg)
        End Function

        Private Sub SetSelectedValue(arg1 As T, arg2 As Boolean)
            ' Unchecking a wrapper is ignored; only checking another value changes the selection,
            ' which gives radio-button behaviour.
            If arg2 Then SelectedValue = arg1
        End Sub
    End Class

    Public MustInherit Class EnumWrapperBase
        Property EnumBaseType As Type
        ''' <summary>
        ''' Boxed copy of the enum value, read by EnumValueConverterHelper without knowing T.
        ''' </summary>
        Property OriginalValue As Object
    End Class

    Public Class EnumWrapper(Of T As Structure)
        Inherits EnumWrapperBase
        Implements ComponentModel.INotifyPropertyChanged

        Dim _IsSelectedCallback As Func(Of T, Boolean)
        Dim _SetSelected As Action(Of T, Boolean)

        Sub New(val As T, getIsSelected As Func(Of T, Boolean), setSelected As Action(Of T, Boolean))
            EnumBaseType = val.GetType
            Me.Value = val
            Me.OriginalValue = Me.Value
            _IsSelectedCallback = getIsSelected
            _SetSelected = setSelected
        End Sub

        ''' <summary>
        ''' Defaults to True; an enum value without a BrowsableAttribute, or whose attributes cannot
        ''' be read, counts as browsable.
        ''' </summary>
        Private _IsBrowsable As Boolean = True
        Public ReadOnly Property IsBrowsable As Boolean
            Get
                Try
                    Dim attributes = EnumsNET.Enums.GetAttributesUnsafe(Of T)(Me.Value)
                    If attributes IsNot Nothing Then
                        Dim browsableAttribute = attributes.Get(Of ComponentModel.BrowsableAttribute)()
                        If browsableAttribute IsNot Nothing Then _IsBrowsable = browsableAttribute.Browsable
                    End If
                Catch ex As Exception
                    _IsBrowsable = True
                End Try
                Return _IsBrowsable
            End Get
        End Property

        Private _Description As String = ""
        Public ReadOnly Property Description As String
            Get
                ' Looked up once and cached: the DescriptionAttribute text if present, otherwise
                ' the value's name from ToString, which is also used when reading attributes
                ' throws.
                If _Description = "" Then
                    Try
                        Dim attributes = EnumsNET.Enums.GetAttributesUnsafe(Of T)(Me.Value)
                        If attributes IsNot Nothing Then
                            Dim descriptionAttribute = attributes.Get(Of ComponentModel.DescriptionAttribute)()
                            If descriptionAttribute IsNot Nothing Then _Description = descriptionAttribute.Description
                        End If
                        If _Description = "" Then _Description = Me.Value.ToString
                    Catch ex As Exception
                        _Description = Me.Value.ToString
                    End Try
                End If
                Return _Description
            End Get
        End Property

        Public Property Value As T

        Public Property IsSelected As Boolean
            Get
                ' Selection is derived from the owning collection on every read, so
                ' RaiseSelectedChanged only needs to announce the change.
                Return _IsSelectedCallback.Invoke(Me.Value)
            End Get
            Set(value As Boolean)
                _SetSelected.Invoke(Me.Value, value)
            End Set
        End Property

        Public Sub RaiseSelectedChanged()
            Me.RaisePropertyChanged("IsSelected")
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Two wrappers are equal when they wrap the same enum value, regardless of which
            ' collection or delegates they carry.
            If TypeOf obj Is EnumWrapper(Of T) Then Return DirectCast(obj, EnumWrapper(Of T)).Value.Equals(Me.Value)
            Return False
        End Function

        Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private Sub RaisePropertyChanged(PropertyName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(PropertyName))
        End Sub

    End Class
End Class
