' Declares a DataGrid text column type that adds no behaviour of its own.
Imports System.Windows.Controls

Public Class DataGridLongColumn
    Inherits DataGridTextColumn

End Class
