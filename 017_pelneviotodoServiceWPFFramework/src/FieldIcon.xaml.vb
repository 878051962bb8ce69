''' <summary>
''' Chooses an icon name for the definition field held in DataContext, so a binding on IconName can
''' follow it. IconName looks up the field's DefaultEditorType in the shared IconDictionary. It
''' returns "help" when DataContext is not a DefinitionFieldBase, when the editor type has no entry,
''' or when the lookup fails. IconName is computed, not stored, so the class raises PropertyChanged
''' for it on each DataContext change; that event is what keeps bindings current. Several editor
''' types share one icon; for example, DatePicker and DateAndTimePicker both give "calendar-range".
''' IconDictionary is static and mutable, so a change to it affects every instance.
''' </summary>
Public Class FieldIcon : Implements System.ComponentModel.INotifyPropertyChanged

    Public ReadOnly Property IconName() As String
        Get

            If Field Is Nothing Then Return "help"

            Try

                Return IconDictionary(Me.Field.DefaultEditorType)

            Catch ex As Exception
                Return "help"

            End Try

        End Get
    End Property

    Public ReadOnly Property Field() As Definition.DefinitionFieldBase
        Get
            Return TryCast(Me.DataContext, Definition.DefinitionFieldBase)
        End Get
    End Property

    Private Sub FieldIcon_DataContextChanged(sender As Object, e As Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IconName"))
    End Sub

    Shared _IconDictionary As Dictionary(Of Enumerations.EditorTypes, String) = New Dictionary(Of Enumerations.EditorTypes, String) From
        {
          {Enumerations.EditorTypes.DateAndTimePicker, "calendar-range"},
          {Enumerations.EditorTypes.DatePicker, "calendar-range"},
          {Enumerations.EditorTypes.MultiLineText, "form-textbox"},
          {Enumerations.EditorTypes.ComboBoxText, "form-select"},
          {Enumerations.EditorTypes.AutoCompleteText, "form-select"},
          {Enumerations.EditorTypes.SingleReferencePicker, "link-variant"},
          {Enumerations.EditorTypes.MultiReferencePicker, "link-variant"},
          {Enumerations.EditorTypes.SingleSubReferencePicker, "link-variant"},
          {Enumerations.EditorTypes.MultiSubReferencePicker, "link-variant"},
          {Enumerations.EditorTypes.MultiIntChoiceListText, "format-list-checks"},
          {Enumerations.EditorTypes.MultiIntChoiceListDropDown, "format-list-checks"},
          {Enumerations.EditorTypes.MultiIntChoiceList, "format-list-checks"},
          {Enumerations.EditorTypes.MultiIntChoiceListWeightedArray, "format-list-checks"},
          {Enumerations.EditorTypes.MultiTextChoiceListText, "format-list-checks"},
          {Enumerations.EditorTypes.MultiTextChoiceListDropDown, "format-list-checks"},
          {Enumerations.EditorTypes.MultiTextChoiceList, "format-list-checks"},
          {Enumerations.EditorTypes.TextChoiceListText, "form-dropdown"},
          {Enumerations.EditorTypes.IntChoiceListText, "form-dropdown"},
          {Enumerations.EditorTypes.ImageEditor, "image"},
          {Enumerations.EditorTypes.IntegerPicker, "numeric"},
          {Enumerations.EditorTypes.FloatPicker, "numeric"},
          {Enumerations.EditorTypes.CurrencyPicker, "cash-100"},
          {Enumerations.EditorTypes.TimePicker, "clock-outline"},
          {Enumerations.EditorTypes.IntDateRangeEditor, "calendar-clock"},
          {Enumerations.EditorTypes.PictureButton, "gesture-tap-button"}
    }

    Public Shared ReadOnly Property IconDictionary() As Dictionary(Of Enumerations.EditorTypes, String)
        Get
            Return FieldIcon._IconDictionary
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
