' Previews a file by binding the FileName dependency property to an embedded browser: each change
' to the property, from code or a binding, runs the registered callback, which navigates
' _PreviewBrowser to the new value.
Imports System.Windows
Imports pelnevio.Common.Logging
Partial Public Class FilePreviewControl
    Private Shared ReadOnly Log As New LogService(NLog.LogManager.GetCurrentClassLogger)


#Region "DependencyProperty FileName"

    Public Shared ReadOnly FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName",
                                                                                                 GetType(String),
                                                                                                 GetType(FilePreviewControl),
                                                                                                 New System.Windows.PropertyMetadata(AddressOf FileNameChanged))
    Public Property FileName() As String
        Get
            Return CStr(GetValue(FileNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(FileNameProperty, value)
        End Set
    End Property

    Private Shared Sub FileNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' Any exception here, including one from the browser's navigation, is caught and
            ' logged, so a bad path never escapes into the property setter.
            CType(d, FilePreviewControl)._PreviewBrowser.Navigate(CStr(e.NewValue))
        Catch ex As Exception
            ' The arguments are passed as a lambda.
            Log.Error(ex, "Navigating PreviewBrowser to {0}", Function() New Object() {e.NewValue})
        End Try
    End Sub

#End Region
End Class
