' A class whose one enum property defaults to ValueThree.
Namespace ViewModel
Public Class SelectionTest
    Public Property Value As TestEnums = TestEnums.ValueThree
End Class
End Namespace
