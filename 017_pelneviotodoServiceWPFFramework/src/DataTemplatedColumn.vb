' Builds grid cells from DataTemplates looked up by name in the application's resources, using the
' whole row item as content. The display cell uses TemplateName and the editing cell uses
' EditTemplateName. A missing key or a resource that is not a DataTemplate throws, and the cell
' becomes the fail indicator.
Imports System.Windows
Imports System.Windows.Controls

Public Class DataTemplatedColumn
    Inherits FailSafeDataGridColumn

    ''' <summary>
    ''' This is a plain field, not a dependency property, so it cannot be bound and must be set in
    ''' code, as SubObjectsTableView does.
    ''' </summary>
    Public TemplateName As String

    ''' <summary>
    ''' The lookup goes through Application.Current, so templates defined only on a window or on the
    ''' grid itself are not found. FindResource throws when the key is missing.
    ''' </summary>
    Private Shared Function GetTemplatedContentControl(templateName As String, data As Object) As ContentControl
        Return New ContentControl With {
            .ContentTemplate = DirectCast(Application.Current.FindResource(templateName), DataTemplate),
            .Content = data
        }
    End Function

    Private _EditTemplateName As String = ""

    Public Property EditTemplateName As String
        Get
            ' In VB, Nothing also compares equal to "", so an unset or cleared edit name falls
            ' back to TemplateName.
            If _EditTemplateName = "" Then
                Return TemplateName
            Else
                Return _EditTemplateName
            End If
        End Get
        Set(value As String)
            _EditTemplateName = value
        End Set
    End Property

    Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Try
            Return GetTemplatedContentControl(EditTemplateName, dataItem)
        Catch ex As Exception
            Return FailIndicator(ex)
        End Try

    End Function

    Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Try
            Return GetTemplatedContentControl(TemplateName, dataItem)
        Catch ex As Exception
            Return FailIndicator(ex)
        End Try
    End Function
End Class
