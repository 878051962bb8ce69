' Displays an image attachment and rebuilds its AttachmentLoadingInfoBase whenever the DataContext
' or the ImageID dependency property changes. The info object is created on the first read of
' AttachmentInfo and announced to bindings through the control's own PropertyChanged event. A
' ViewServiceProperty DataContext takes precedence over a general image addressed by ImageID.
Imports pelnevio.Common.Converters
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class ImagePropertyViewer
       Implements INotifyPropertyChanged
       Const LOADING_IMAGE As String = ""

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public Shared Shadows ReadOnly ImageIDProperty As DependencyProperty =
		DependencyProperty.Register("ImageID", GetType(String), GetType(ImagePropertyViewer),
															 New PropertyMetadata(New PropertyChangedCallback(AddressOf ImageIDChanged)))
	Public Property ImageID As String
		Get
			Return GetValue(ImageIDProperty)
		End Get
		Set(value As String)
			SetValue(ImageIDProperty, value)
		End Set
	End Property
	''' <summary>
	''' ImageID changes reuse the DataContext handler, so both triggers reset the cached info the
	''' same way.
	''' </summary>
	Private Shared Sub ImageIDChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		DirectCast(d, ImagePropertyViewer).AttachmentPropertyViewer_DataContextChanged(d, e)
	End Sub

	Private ReadOnly Property MyProperty As ViewServiceProperty
		Get
			Return TryCast(DataContext, ViewServiceProperty)
		End Get
	End Property

	Public ReadOnly Property AttachmentInfo As AttachmentLoadingInfoBase
		Get
			If _AttachmentInfo Is Nothing Then
                   ' When both sources exist, the second assignment wins, so the property-bound
                   ' info replaces the one built from WPFServiceLocator.GeneralAttachments.
                   If ImageID <> LOADING_IMAGE Then _AttachmentInfo = New ImageLoadingInfo(WPFServiceLocator.GeneralAttachments, ImageID)
                   If MyProperty IsNot Nothing Then _AttachmentInfo = New ImageLoadingInfo(MyProperty)
			End If
			Return _AttachmentInfo
		End Get
	End Property
	Private _AttachmentInfo As AttachmentLoadingInfoBase = Nothing

	Public Sub RaisePropertyChanged(PropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
	End Sub

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub AttachmentPropertyViewer_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		' Dropping the cache and raising the change makes bindings read AttachmentInfo again,
		' which builds a fresh info object.
		_AttachmentInfo = Nothing
		RaisePropertyChanged(NameOf(AttachmentInfo))
	End Sub

End Class
