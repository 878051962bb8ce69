' A base for template columns whose cell builders turn exceptions into an indian-red TextBlock
' showing "#" plus the message.
Imports System.Windows.Controls
Imports System.Windows.Media

Public MustInherit Class FailSafeDataGridColumn
    Inherits DataGridTemplateColumn


    Protected Function FailIndicator(e As Exception) As TextBlock
        Return New TextBlock() _
                    With {.Text = "#" & e.Message, .Background = New SolidColorBrush(Colors.IndianRed)}

    End Function

End Class
