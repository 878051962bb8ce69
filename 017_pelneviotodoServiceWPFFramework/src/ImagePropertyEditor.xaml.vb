' Code-behind class that holds no members or behavior of its own.
Imports System.Windows.Controls
Public Class ImagePropertyEditor

End Class
