' Key event arguments for a special key. The handler can set replacement text and ask for an
' immediate fire.
Imports System.Windows
Imports System.Windows.Input

Public Class AutoFireSpecialKeyEventArgs : Inherits KeyEventArgs

    Public Sub New(keyboard As KeyboardDevice, inputSource As PresentationSource, timestamp As Integer, key As Key)
        MyBase.New(keyboard, inputSource, timestamp, key)
    End Sub

    Public Property FireNow As Boolean = False
    Public Property NewText As String

End Class
