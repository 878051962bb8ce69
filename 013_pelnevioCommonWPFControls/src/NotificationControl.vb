' Displays notifications delivered through the MVVM Light messenger. Setting Token re-registers
' the control for UserNotification messages sent with that token. Each received message is written
' to the read-only MessageContent on the UI thread. Its change callback then schedules Clear after
' Timeout when Timeout is positive, and Clear resets the content to Nothing. MessageTemplate lets
' the style choose how the content is drawn.
Imports pelnevio.todoService.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Logging
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.Common.Utilities

Public Class NotificationControl
    Inherits Control

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' The callback runs only when the token value actually changes, so assigning the same token
    ''' twice does not re-register.
    ''' </summary>
    Public Shared ReadOnly TokenProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Token), GetType(String), GetType(NotificationControl), New PropertyMetadata("", AddressOf TokenChanged))
    Public Shared ReadOnly TimeoutProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Timeout), GetType(Integer), GetType(NotificationControl), New PropertyMetadata(0))
    Private Shared ReadOnly MessageContentPropertyKey As DependencyPropertyKey =
        DependencyProperty.RegisterReadOnly(NameOf(MessageContent), GetType(Object), GetType(NotificationControl), New PropertyMetadata(AddressOf MessageContentChanged))
    Public Shared ReadOnly MessageContentProperty As DependencyProperty = MessageContentPropertyKey.DependencyProperty
    Public Shared ReadOnly MessageTemplateProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(MessageTemplate), GetType(DataTemplate), GetType(NotificationControl), New PropertyMetadata(Nothing))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(NotificationControl), New FrameworkPropertyMetadata(GetType(NotificationControl)))
    End Sub

    ''' <summary>
    ''' string corresponding to the Token property of UserNotifications to display
    ''' </summary>
    Public Property Token As String
        Get
            Return GetValue(TokenProperty)
        End Get
        Set(value As String)
            SetValue(TokenProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs for the control whose Token changed; d is both the messenger recipient and the instance
    ''' whose SetMessage handles messages.
    ''' </summary>
    Private Shared Sub TokenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Any failure, including resolving the messenger, is logged as a warning and not
            ' rethrown, so setting Token never throws from here.
            Dim messengerService = TodoServiceLocator.GetService(Of IMessenger)()

            ' The default token is empty, so the first assignment skips unregistering. Later
            ' changes first drop the registration under the previous token, then register under
            ' the new one.
            If CStr(e.OldValue) <> "" Then
                messengerService.Unregister(Of UserNotification)(d, e.OldValue)
            End If
            messengerService.Register(Of UserNotification)(d, CStr(e.NewValue), AddressOf CType(d, NotificationControl).SetMessage)
        Catch ex As Exception
            log.Warn(ex, "Error while registering UserNotificationMessage")
        End Try
    End Sub

    Private Sub SetMessage(obj As UserNotification)
        ' Messages may be sent from any thread. The helper runs the update directly on the UI
        ' thread or queues it there otherwise, and the read-only property can only be set through
        ' its key.
        DispatcherHelper.CheckBeginInvokeOnUI(Sub()
                                                  SetValue(MessageContentPropertyKey, obj)
                                              End Sub)
        Return
    End Sub

    Public Property Timeout As Integer
        Get
            Return GetValue(TimeoutProperty)
        End Get
        Set(value As Integer)
            SetValue(TimeoutProperty, value)
        End Set
    End Property

    Public ReadOnly Property MessageContent As Object
        Get
            Return GetValue(MessageContentProperty)
        End Get
    End Property

    Private Shared Sub MessageContentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        ' Timeout is read when the content changes, not when it was set. A value of zero or below
        ' leaves the message shown until another one replaces it.
        Dim timeoutValue As Integer = CInt(d.GetValue(TimeoutProperty))
        If timeoutValue > 0 Then
            ' Clear is handed to ActionDelayer together with the Timeout value as its delay.
            ActionDelayer.ExecuteAfter(timeoutValue, AddressOf CType(d, NotificationControl).Clear)
        End If
    End Sub

    Private Sub Clear()
        ' Uses the same UI-thread dispatch as SetMessage, because writing the read-only property
        ' needs the key on the dispatcher thread.
        DispatcherHelper.CheckBeginInvokeOnUI(Sub() SetValue(MessageContentPropertyKey, Nothing))
    End Sub

    Public Property MessageTemplate As DataTemplate
        Get
            Return GetValue(MessageTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(MessageTemplateProperty, value)
        End Set
    End Property

End Class
