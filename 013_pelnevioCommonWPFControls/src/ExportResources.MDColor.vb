Partial Public Class ExportResources

    ''' <summary>
    ''' The palette colour with this id, as listed in MDColor.MDColors.
    ''' </summary>
    Public Shared ReadOnly Property MDColor(id As Global.pelnevio.Common.WPFControls.MDColor.MDColorNames) As Global.pelnevio.Common.WPFControls.MDColor
        Get
            Return Global.pelnevio.Common.WPFControls.MDColor.MDColor(id)
        End Get
    End Property
End Class
