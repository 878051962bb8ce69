' Notification messages for the framework. Each message gets a new GUID when constructed; plain
' notifications default to LastOne True, while progress messages set it to False and track
' numbered steps.
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.DefinitionBase
Imports Microsoft.SharePoint.Client

Public MustInherit Class FrameworkNotificationBase
    Public Enum NotificationStates

        Once
        Series
        Done
    End Enum
    Public ID As Guid
    Public LastOne As Boolean = True
    Public BlockingIssue As Boolean
    Public Sub New()
        ID = Guid.NewGuid()
    End Sub
End Class

Public Class FrameworkNotificationMessage
    Inherits FrameworkNotificationBase

    Public Message As String


End Class


Public Class FrameworkProgressMessage : Inherits FrameworkNotificationMessage
    Public Sub New(totalSteps As Integer)
        Me.TotalSteps = totalSteps
        IsIndeterminate = False
        LastOne = False
    End Sub

    ''' <summary>
    ''' With no total given, the progress is indeterminate and TotalSteps stays at -1.
    ''' </summary>
    Public Sub New()
        IsIndeterminate = True
        LastOne = False
    End Sub
    Public TotalSteps As Integer = -1
    Public StepTitle As String
    Public CurrentStep As Integer
    Public IsIndeterminate As Boolean

    ''' <summary>
    ''' The step count rises before the title is stored, so the first call makes CurrentStep 1.
    ''' </summary>
    Public Sub NextStep(stepTitle As String)
        Me.CurrentStep += 1
        Me.StepTitle = stepTitle
    End Sub

    ''' <summary>
    ''' Gives a fraction rather than a percentage: 3 of 4 steps gives 0.75. VB's / divides as
    ''' floating point. Any total of 0 or below gives 0.
    ''' </summary>
    Public ReadOnly Property ProgressPercentage As Double
        Get
            If TotalSteps > 0 Then
                Return CurrentStep / TotalSteps
            End If
            Return 0
        End Get

    End Property
End Class
