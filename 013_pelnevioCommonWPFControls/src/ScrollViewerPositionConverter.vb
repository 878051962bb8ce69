' Scales a width measured in one scrollable area to the matching width in another, using the ratio
' of their widths. It expects four values in a fixed order: the width to scale, the target's
' extent width, then the source's extent and viewport widths. The margin properties widen the
' input and narrow the output.
Imports System.Globalization
Imports System.Windows.Data
Imports pelnevio.Common.Logging

Public Class ScrollViewerPositionConverter
    Implements IMultiValueConverter

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Twice this amount is removed from the result, and twice SourceMargin is added to the input
    ''' width, once for each side.
    ''' </summary>
    Property Margin As Double
    Public Property SourceMargin As Double = 0

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            Dim originalWidth As Double = CDbl(values(0)) + SourceMargin * 2
            Dim targetExtentWidth As Double = CDbl(values(1))
            Dim sourceExtentWidth As Double = CDbl(values(2))
            Dim sourceViewportWidth As Double = CDbl(values(3))

            Dim res As Double = targetExtentWidth
            ' When the source scrolls, its extent is the reference; otherwise its viewport is. For
            ' example, width 100, target extent 2000, source extent 1000 and viewport 500 give 100
            ' × 2 = 200. If both source widths are 0, res stays the raw target extent.
            If sourceExtentWidth > sourceViewportWidth And sourceExtentWidth > 0 Then
                res = originalWidth * (targetExtentWidth / sourceExtentWidth)
            ElseIf sourceViewportWidth > 0 Then
                res = originalWidth * (targetExtentWidth / sourceViewportWidth)
            End If


            ' With Margin 5 the example ends at 190. The clamp stops a large margin from producing
            ' a negative width.
            Dim finalResult As Double = Math.Max(res - Margin * 2, 0)

            log.Trace("Originalwidth:{0} TargetExtentWidth:{1} SourceExtentWidth:{2} SourceViewportWidth:{3} Result:{4} FinalREsult:{5}", Function() New Object() {originalWidth, targetExtentWidth, sourceExtentWidth, sourceViewportWidth, res, finalResult})

            Return finalResult
        Catch ex As Exception
            ' Fewer than four values, or values CDbl cannot read such as UnsetValue, produce width
            ' 0.
            Return 0.0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
