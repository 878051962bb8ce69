Public Class FieldIcon : Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Returns "help" when there is no field or its editor type is not in the dictionary, where the
    ''' KeyNotFoundException is caught.
    ''' </summary>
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

    ''' <summary>
    ''' Read from DataContext on every call; Nothing when DataContext is not a DefinitionFieldBase.
    ''' </summary>
    Public ReadOnly Property Field() As Definition.DefinitionFieldBase
        Get
            Return TryCast(Me.DataContext, Definition.DefinitionFieldBase)
        End Get
    End Property

    ''' <summary>
    ''' IconName is computed, not stored, so this event is the only thing that makes bindings read
    ''' it again.
    ''' </summary>
    Private Sub FieldIcon_DataContextChanged(sender As Object, e As Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IconName"))
    End Sub

    ''' <summary>
    ''' Several editor types share one icon name; any editor type not listed falls back to "help".
    ''' </summary>
    Shared _IconDictionary As Dictionary(Of Enumerations.EditorTypes, String) = New Dictionary(Of Enumerations.EditorTypes, String) From
        {
          {Enumerations.EditorTypes.DateTimeEditor, "calendar-range"},
          {Enumerations.EditorTypes.FormattedText, "form-textbox"},
          {Enumerations.EditorTypes.ComboBizEditor, "form-select"},
          {Enumerations.EditorTypes.ComboEditor, "form-select"},
          {Enumerations.EditorTypes.HTMLEditor, "text-box-outline"},
          {Enumerations.EditorTypes.Link, "link-variant"},
          {Enumerations.EditorTypes.LinkRecursive, "link-variant"},
          {Enumerations.EditorTypes.LinkedObjectsEditor, "link-variant"},
          {Enumerations.EditorTypes.LinkedObjectsRecursivEditor, "link-variant"},
          {Enumerations.EditorTypes.ListEditor, "format-list-checks"},
          {Enumerations.EditorTypes.ListOrderedEditor, "format-list-checks"},
          {Enumerations.EditorTypes.ListTextEditor, "format-list-checks"},
          {Enumerations.EditorTypes.ListEditWithCodeAuto, "format-list-checks"},
          {Enumerations.EditorTypes.TextFromDefinition, "form-dropdown"},
          {Enumerations.EditorTypes.Image, "image"},
          {Enumerations.EditorTypes.DoubleEditor, "numeric"},
          {Enumerations.EditorTypes.DecimalEditor, "numeric"},
          {Enumerations.EditorTypes.CurrencyEditor, "cash-100"},
          {Enumerations.EditorTypes.TimeOnlyEditor, "clock-outline"},
          {Enumerations.EditorTypes.NumberRange, "calendar-clock"},
          {Enumerations.EditorTypes.Hyperlink, "gesture-tap-button"}
    }

    ''' <summary>
    ''' Shared and mutable: changes reach every FieldIcon, but existing icons only refresh on their
    ''' next DataContext change.
    ''' </summary>
    Public Shared ReadOnly Property IconDictionary() As Dictionary(Of Enumerations.EditorTypes, String)
        Get
            Return FieldIcon._IconDictionary
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
