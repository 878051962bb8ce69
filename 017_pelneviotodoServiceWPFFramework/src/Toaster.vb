' Shows Xceed MaterialToast popups over an owner element by two routes. The shared Register
' watches one property of a notifying object and toasts its new value on each change. The instance
' Register subscribes to UserNotification messages and toasts their Message on the UI thread. Both
' routes end in ToastThis, which copies Settings onto a new toast.
Imports Xceed.Wpf.Toolkit
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports GalaSoft.MvvmLight.Messaging
Imports GalaSoft.MvvmLight.Threading
Imports pelnevio.todoService.Common

Public Class Toaster

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Class Settings
        Public Property Location As MaterialToastLocationEnum = CType(3, MaterialToastLocationEnum)
        Public Property SlidingDirection As Orientation = Orientation.Vertical
        Public Property Background As Brush = New SolidColorBrush(ColorConverter.ConvertFromString("#EEEEEE"))
        Public Property Foreground As Brush = New SolidColorBrush(ColorConverter.ConvertFromString("#333333"))
        Public Property DisplayTime As TimeSpan = TimeSpan.FromSeconds(6)
        Public Property IsCloseButtonVisible As Boolean = False
        Public Property CornerRadius As New CornerRadius(2)
    End Class

    ''' <summary>
    ''' Toasters built without settings share this object by reference, so changing it affects all
    ''' of them.
    ''' </summary>
    Public Shared DefaultSettings As New Settings
    ''' <summary>
    ''' Keys combine the sender's hash code and the property name. For example, a sender hashing to
    ''' 42 that is watched on Status gives 42#Status.
    ''' </summary>
    Private Shared _ToasterRegister As New Dictionary(Of String, Toaster)
    Private Shared Function GetToaster(sender As Object, propertyName As String) As Toaster
        Dim key = sender.GetHashCode.ToString & "#" & propertyName
        If _ToasterRegister.ContainsKey(key) Then
            Return _ToasterRegister(key)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Registering the same sender and property again replaces the earlier toaster.
    ''' </summary>
    Public Shared Sub Register(sender As INotifyPropertyChanged, propertyName As String, toastOwner As FrameworkElement, Optional settings As Settings = Nothing)
        Dim key = sender.GetHashCode.ToString & "#" & propertyName
        _ToasterRegister(key) = New Toaster(toastOwner, settings)
        ' Removing the handler before adding it keeps a single handler per sender, even when
        ' several of its properties are registered.
        RemoveHandler sender.PropertyChanged, AddressOf ToastMessageChanged
        AddHandler sender.PropertyChanged, AddressOf ToastMessageChanged
    End Sub

    ''' <summary>
    ''' Changes to properties without a toaster are ignored, and a failed reflection read or toast
    ''' is logged instead of reaching the sender.
    ''' </summary>
    Private Shared Sub ToastMessageChanged(sender As Object, e As PropertyChangedEventArgs)
        If GetToaster(sender, e.PropertyName) IsNot Nothing Then
            Try
                Dim propertyValue = sender.GetType().GetProperty(e.PropertyName).GetValue(sender)
                GetToaster(sender, e.PropertyName).ToastThis(propertyValue)
            Catch ex As Exception
                log.Warn(ex, "Error while Auto-Toasting")
            End Try
        End If
        sender.GetHashCode()
    End Sub

    Private _ID As String
    Public ReadOnly Property ID As String
        Get
            ' The ID is created on the first read and then kept.
            If _ID = "" Then _ID = Guid.NewGuid.ToString
            Return _ID
        End Get
    End Property

    Private _ToastOwner As FrameworkElement
    Public ReadOnly Property ToastOwner As FrameworkElement
        Get
            Return _ToastOwner
        End Get
    End Property

    ''' <param name="ToastOwner">Generally a Page or Window, the Creator of the Messenger</param>
    ''' <param name="settings">Use Null for Default</param>
    Public Sub New(ToastOwner As FrameworkElement, Optional settings As Settings = Nothing)
        If settings Is Nothing Then
            _Settings = Toaster.DefaultSettings
        Else
            _Settings = settings
        End If
        _ToastOwner = ToastOwner
    End Sub

    Private _Settings As Settings
    ''' <summary>
    ''' Only messages sent with this token arrive. Passing False for keepTargetAlive means the
    ''' messenger holds this toaster weakly. CheckBeginInvokeOnUI runs the toast on the UI thread.
    ''' </summary>
    Public Sub Register(messenger As IMessenger)
        messenger.Register(Of UserNotification)(Me, "_ToastNotification",
                                                Sub(obj) DispatcherHelper.CheckBeginInvokeOnUI(Sub() Toast(obj)), False)
    End Sub

    Private Sub ToastThis(obj As Object)
        If ToastOwner Is Nothing Then Return
        If obj Is Nothing Then Return
        ' Values whose text is empty are also skipped.
        If obj.ToString = "" Then Return

        Dim newToast As MaterialToast = New MaterialToast(ToastOwner)
        With _Settings
            newToast.Location = .Location
            newToast.SlidingDirection = .SlidingDirection
            newToast.Background = .Background
            newToast.Foreground = .Foreground
            newToast.DisplayTime = .DisplayTime
            newToast.IsCloseButtonVisible = .IsCloseButtonVisible
            newToast.CornerRadius = .CornerRadius
        End With
        newToast.Content = obj
        newToast.ShowToast()
    End Sub

    Public Sub Toast(obj As UserNotification)
        ' obj must not be null.
        ToastThis(obj.Message)
    End Sub

End Class
