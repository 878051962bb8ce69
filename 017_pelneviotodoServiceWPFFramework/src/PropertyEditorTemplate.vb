Imports System.Windows
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.WPFFramework.ViewModel

''' <summary>
''' Chooses whether this template fits a ViewServiceProperty by combining two settings on the
''' template: ValueType, checked against the item's ServiceValue, and a requested editor kind,
''' checked against the item's EditorType. Both are dependency properties, so markup can set them.
''' _MatchItem turns the two checks into a Matches strength for the base template.
''' </summary>
Public Class PropertyEditorTemplate
    Inherits DynamicTemplateBase(Of ViewServiceProperty)

    Public Shared ReadOnly ValueTypeProperty As DependencyProperty =
            DependencyProperty.Register("ValueType", GetType(Type), GetType(PropertyEditorTemplate))

    Public Property ValueType As Type
        Get
            Return CType(GetValue(ValueTypeProperty), Type)
        End Get
        Set(value As Type)
            SetValue(ValueTypeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EditorTypeProperty As DependencyProperty =
            DependencyProperty.Register("EditorType", GetType(EditorTypes), GetType(PropertyEditorTemplate),
                                        New PropertyMetadata(Nothing))

    Public Property EditorType As EditorTypes
        Get
            Return GetValue(EditorTypeProperty)
        End Get
        Set(value As EditorTypes)
            SetValue(EditorTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' With EditorType NotSpecified only the value type decides.
    ''' </summary>
    Protected Overrides Function _MatchItem(item As ViewServiceProperty, container As DependencyObject,
                                            selectorContext As Object) As DynamicTemplateBase.Matches
        ' This is computed first because the NotSpecified branch and the fallback branch below
        ' both use it.
        Dim typeMatch = DynamicTemplate.GetTypeMatch(ValueType, item.ServiceValue)

        If EditorType = EditorTypes.NotSpecified Then
            Return typeMatch
        ElseIf item.EditorType = EditorType Then
            Return DynamicTemplateBase.Matches.DirectlyMatching
        ElseIf typeMatch <> DynamicTemplateBase.Matches.NotMatching Then
            Return DynamicTemplateBase.Matches.SecondaryMatching
        End If

        ' This is reached only when the editor kinds differ and the value type does not match
        ' either.
        Return DynamicTemplateBase.Matches.NotMatching
    End Function
End Class
