' Extends Icon with an overlay: two attached properties name a second icon and choose the corner
' it occupies, for templates to read. The static constructor registers this type's own default
' style key. If that fails, it logs a warning instead of letting the type initializer throw.
' Instances stay out of keyboard tab navigation.
Imports pelnevio.Common.Logging
Imports NLog
Imports System.Windows

Public Class IconMD
    Inherits Icon

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())

    Shared Sub New()
        Try
            DefaultStyleKeyProperty.OverrideMetadata(GetType(IconMD), New FrameworkPropertyMetadata(GetType(IconMD)))
        Catch ex As Exception
            ' A failed style-key override is logged as a warning rather than propagated.
            log.Warn(ex, "Error in MDIIcon")
        End Try
    End Sub

    Public Sub New()
        ' Keeps the icon out of tab navigation.
        IsTabStop = False
    End Sub

#Region "Attached OverlayName Property "
    ''' <summary>
    ''' Getter and setter throw ArgumentNullException for a null element.
    ''' </summary>
    Public Shared Function GetOverlayName(element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(IconMD.OverlayNameProperty))
    End Function

    Public Shared Sub SetOverlayName(element As DependencyObject, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(IconMD.OverlayNameProperty, value)
    End Sub

    Public Shared ReadOnly OverlayNameProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("OverlayName", GetType(String), GetType(IconMD), New PropertyMetadata(Nothing))

#End Region

#Region "Attached OverlayPosition Property "
    ''' <summary>
    ''' Byte-backed, with None as 0 and the four corners numbered 1 to 4.
    ''' </summary>
    Public Enum OverlayPositions As Byte
        None = 0
        TopLeft = 1
        TopRight = 2
        BottomLeft = 3
        BottomRight = 4
    End Enum


    Public Shared Function GetOverlayPosition(element As DependencyObject) As OverlayPositions
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(IconMD.OverlayPositionProperty), OverlayPositions)
    End Function

    Public Shared Sub SetOverlayPosition(element As DependencyObject, value As OverlayPositions)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(IconMD.OverlayPositionProperty, value)
    End Sub

    Public Shared ReadOnly OverlayPositionProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("OverlayPosition", GetType(OverlayPositions), GetType(IconMD), New PropertyMetadata(Nothing))

#End Region
End Class
