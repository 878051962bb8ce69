' Presents a custom template as a tab over a service object. The constructor takes the label and
' index from the template, and an ordering counter fills in a missing order. On request, the WPF
' service locator builds the model from the template plus either the raw source object or a row
' wrapper around it.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
Public Class ViewCustomTab
    Inherits ViewTabWrapper

    Public Sub New(sourceObject As ViewServiceObject, template As CustomTemplate, counter As IntCounter)
        MyBase.New(sourceObject, template.Label, template.Index)
        Me.Template = template

        ' An order still at Nothing gets the counter's next value, so tabs without an explicit
        ' order are numbered in the order they are created.
        If Me.Order = Nothing Then
            Me._Order = counter.GetNext
        End If
        _SourceObject = sourceObject
    End Sub

    Private _SourceObject As ViewServiceObject

    Protected Overrides Function _GetIndex() As Integer
        Return Me.Order
    End Function

    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Return Task.FromResult(Label)
    End Function


    Private _Template As CustomTemplate
    Property Template As CustomTemplate
        Get
            Return _Template
        End Get
        Set(value As CustomTemplate)
            _Template = value
        End Set
    End Property

    Protected Overrides Function GetModelAsync() As Task(Of Object)
        Return WPFServiceLocator.GetModelFromCustomTemplate(Template, GetInjectedObject)
    End Function

    Private Function GetInjectedObject() As Object
        If Template.DataContextGenerator <> "" Then
            Return New LibraryRowWrapper(_SourceObject, False, _SourceObject)
        Else
            Return _SourceObject
        End If
    End Function

End Class
End Namespace
