' Implements IDatabaseLogger with a CountRequest that ignores every status code, so no requests
' are counted.
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Logger
Imports System.Net
Imports System.Net.Http.Headers

#Region "Klassen für Kommunikation"

Class DbNonLogger
    Implements IDatabaseLogger
    Public Sub New()
    End Sub
    Public Sub CountRequest(statuscode As HttpStatusCode) Implements IDatabaseLogger.CountRequest
    End Sub
End Class
#End Region
