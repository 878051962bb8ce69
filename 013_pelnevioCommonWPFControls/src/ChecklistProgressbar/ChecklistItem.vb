' Models one checklist step whose Status drives an estimated progress value. Try and TryAsync move
' the status from Working to Succeeded or Failed around a piece of work. While Working,
' CurrentValue grows from the start time recorded by the Status setter, approaching TotalValue
' without reaching it.
Imports GalaSoft.MvvmLight

Namespace ChecklistProgressbar
Public Class ChecklistItem
    Inherits ViewModelBase

    Public Property Label As String
    Public Property Description As String

    Public Property TotalValue As Double = 1
    Public Property ExpectedHalftimeInSeconds As Double = 1


    Private _StartTime As Date

    Public ReadOnly Property CurrentValue As Double
        Get
            Select Case Status
                Case ProgressStati.Waiting
                    Return 0
                Case ProgressStati.Succeeded, ProgressStati.Failed
                    Return TotalValue
                Case Else
                    Dim timeDone = DateTime.Now.Subtract(_StartTime).TotalSeconds
                    ' With a halftime of 2 s and a TotalValue of 10, the value is 2/(2+2)*10 = 5
                    ' after 2 s and 6/(6+2)*10 = 7.5 after 6 s.
                    Return timeDone / (timeDone + ExpectedHalftimeInSeconds) * TotalValue
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Runs the action synchronously and returns its exception instead of rethrowing it; Nothing
    ''' means success.
    ''' </summary>
    Public Function [Try](action As Action) As Exception
        Try
            Status = ProgressStati.Working
            action()
        Catch ex As Exception
            Status = ProgressStati.Failed
            Return ex
        End Try
        Status = ProgressStati.Succeeded
        Return Nothing
    End Function

    Private _Status As ProgressStati = ProgressStati.Waiting

    Public Property Status As ProgressStati
        Get
            Return _Status
        End Get
        Set(value As ProgressStati)
            ' The ViewModelBase Set raises PropertyChanged and returns True only on a real change,
            ' so setting Working again does not restart the clock.
            If [Set](Function() Status, _Status, value) Then
                If _Status = ProgressStati.Working Then _StartTime = DateTime.Now
            End If
        End Set
    End Property

    ''' <summary>
    ''' The task is usually already running; only awaiting it here decides the final status.
    ''' </summary>
    Public Async Function TryAsync(action As Task) As Task(Of Exception)
        Try
            Status = ProgressStati.Working
            Await action
        Catch ex As Exception
            Status = ProgressStati.Failed
            Return ex
        End Try
        Status = ProgressStati.Succeeded
        Return Nothing
    End Function
End Class
End Namespace
