' A ContentControl that keeps a Segment number in a plain field, separate from the attached
' DynamicGrid.Segment property.
Imports System.Windows
Imports System.Windows.Controls

Public Class DynamicGridItem
    Inherits ContentControl

    Private _Segment As Integer

    Public Property Segment As Integer
        Set(value As Integer)
            _Segment = value
        End Set
        Get
            Return _Segment
        End Get
    End Property

End Class
