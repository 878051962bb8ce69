' Shows each row's service property as a grid column. Each row must be a ViewServiceObjectBase,
' and the value its Property method returns for PropertyPath is used twice. In view mode it is
' placed in a ContentControl drawn with CellTemplate. In edit mode it becomes the DataContext of a
' ServicePropertyEditor. If the cast or the lookup throws, the cell shows the inherited fail
' indicator instead of letting the exception reach the grid.
Imports System.Windows
Imports System.Windows.Controls
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.WPFFramework.ViewModel


Public Class DataGridServicePropertyColumn
    Inherits FailSafeDataGridColumn

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)


    ''' <summary>
    ''' Defaults to "". SubObjectsTableView sets it to a single field ID per column, and the same
    ''' string is passed to item.Property for both the display and the editing cell.
    ''' </summary>
    Public Shared ReadOnly PropertyPathProperty As DependencyProperty =
        DependencyProperty.Register("PropertyPath", GetType(String), GetType(DataGridServicePropertyColumn), New PropertyMetadata(""))

    Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Try
            ' DirectCast throws for any other item type, and the Catch turns that into the red
            ' error cell.
            Dim item As ViewServiceObjectBase = DirectCast(dataItem, ViewServiceObjectBase)

            Return New ContentControl() With {
                    .ContentTemplate = CellTemplate,
                    .Content = item.Property(PropertyPath)
                }
        Catch ex As Exception
            Return FailIndicator(ex)
        End Try

    End Function

    Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Try
            Dim item As ViewServiceObjectBase = DirectCast(dataItem, ViewServiceObjectBase)

            Return New ServicePropertyEditor() With {
                    .DataContext = item.Property(PropertyPath)
                }
        Catch ex As Exception
            Return FailIndicator(ex)
        End Try
    End Function

    ''' <summary>
    ''' This CLR wrapper just forwards to the dependency property; no logic belongs here, because
    ''' bindings and styles set the value without calling this setter.
    ''' </summary>
    Public Property PropertyPath As String
        Set(value As String)
            Me.SetValue(PropertyPathProperty, value)
        End Set
        Get
            Return CStr(Me.GetValue(PropertyPathProperty))
        End Get

    End Property


End Class
