' Defines an attached property that hooks an ISizeReciever's OnSizeChanged to the SizeChanged
' event of the element it is set on. Changing the value unhooks the old receiver and hooks the new
' one.
Imports System.Windows

Public Class SizeReporting
    Public Shared ReadOnly SizeChangesRecieverProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("SizeChangesReciever", GetType(ISizeReciever),
        GetType(SizeReporting), New PropertyMetadata(New PropertyChangedCallback(AddressOf SizeChangesRecieverChanged)))

    Public Shared Function GetSizeChangesReciever(element As DependencyObject) As ISizeReciever
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return DirectCast(element.GetValue(SizeChangesRecieverProperty), ISizeReciever)
    End Function

    Public Shared Sub SetSizeChangesReciever(element As DependencyObject, value As ISizeReciever)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(SizeChangesRecieverProperty, value)
    End Sub

    ''' <summary>
    ''' Only FrameworkElements raise SizeChanged, so other objects keep the value but get no
    ''' handler.
    ''' </summary>
    Private Shared Sub SizeChangesRecieverChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim frameWorkElement = TryCast(d, FrameworkElement)
        If frameWorkElement IsNot Nothing Then
            ' Unhooking the old receiver first stops a replaced receiver from still getting
            ' events; setting Nothing only unhooks.
            If e.OldValue IsNot Nothing AndAlso TypeOf e.OldValue Is ISizeReciever Then _
         RemoveHandler frameWorkElement.SizeChanged, AddressOf DirectCast(e.OldValue, ISizeReciever).OnSizeChanged
            If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is ISizeReciever Then _
         AddHandler frameWorkElement.SizeChanged, AddressOf DirectCast(e.NewValue, ISizeReciever).OnSizeChanged
        End If
    End Sub
End Class
