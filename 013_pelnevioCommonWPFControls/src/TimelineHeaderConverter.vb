Imports System.Globalization
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

''' <summary>
''' Takes header start, next header start, range begin and range end. It decides whether the
''' header overlaps the range and crops its bounds to the range.
''' </summary>
Public Class TimelineHeaderConverter
    Implements System.Windows.Data.IMultiValueConverter

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())
    Private Shared Danger As Long = 0

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Danger += 1

        ' Any non-Date value, such as an unset binding, marks the header out of bounds.
        If TypeOf values(0) IsNot Date OrElse TypeOf values(1) IsNot Date OrElse TypeOf values(2) IsNot Date OrElse TypeOf values(3) IsNot Date Then
            Return New TimelineHeaderInformation() With {.IsWithinBounds = False}
        End If

        Dim result = New TimelineHeaderInformation()

        Try
            Dim headerDateToCheck As Date = CDate(values(0))
            Dim headerNextDateToCheck As Date = CDate(values(1))
            Dim beginDate As Date = CDate(values(2))
            Dim endDate As Date = CDate(values(3))


            ' Works on whole days. The header runs from 00:00:01 of its day to 23:59:58 of the
            ' day before the next header, and the range ends at 23:59:59. These offsets keep the
            ' header bounds strictly inside a matching range. For example, with the range ending
            ' on day D and the next header on D+1, the header end is 23:59:58 of D, which is below
            ' 23:59:59, so it is not cropped right.
            beginDate = beginDate.Date
            headerDateToCheck = headerDateToCheck.Date.AddSeconds(1)
            headerNextDateToCheck = headerNextDateToCheck.Date.AddSeconds(-2)
            endDate = endDate.Date.AddDays(1).AddSeconds(-1)

            ' Overlap test: the header does not end before the range begins and does not start
            ' after the range ends. Otherwise the result keeps its defaults.
            If headerNextDateToCheck >= beginDate AndAlso headerDateToCheck <= endDate Then
                result.IsWithinBounds = True
                If headerDateToCheck < beginDate Then
                    result.IsCroppedLeft = True
                    result.HeaderBeginDate = beginDate
                Else
                    result.IsCroppedLeft = False
                    result.HeaderBeginDate = headerDateToCheck
                End If

                If headerNextDateToCheck > endDate Then
                    result.IsCroppedRight = True
                    result.HeaderEndDate = endDate
                Else
                    result.IsCroppedRight = False
                    result.HeaderEndDate = headerNextDateToCheck
                End If

            End If
        Catch ex As Exception
            log.Warn(ex, "Error while resolving TimelineHeaderInformation")
        End Try

        Return result
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
