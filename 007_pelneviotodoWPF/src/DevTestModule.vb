' Holds a development test hook. TestMain runs TestCode synchronously and logs either success or
' the failure. IsTesting exposes the test mode, which starts at NoTesting, and TestClass is a
' labeled behavior with a lazily created Groups collection.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService
Imports pelnevio.todoService.Behaviors

Public Module DevTestModule
    Private Const OUTPATH As String = "T:\todotest"
    Private Const XMLOUT As String = "T:\todotest\test.xml"

    Private ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
    Private _IsTesting As TestModes = TestModes.NoTesting

    Private Function TestCode() As Task
        Return Task.CompletedTask
    End Function

    Public Sub TestMain()
        Try
            ' Wait blocks the caller, and any failure arrives wrapped in an AggregateException
            ' that the catch logs instead of letting it propagate.
            TestCode().Wait()
            log.Debug("This was a successful Testrun")
        Catch e As Exception
            log.Error(e, "Error while Testing")
        End Try
    End Sub

    Public ReadOnly Property IsTesting As TestModes
        Get
            Return _IsTesting
        End Get
    End Property

    Public Class TestClass
        Inherits LabeledBehaviorBase

        Private _Groups As CollectionBehaviorBase(Of GroupDescriptionBase)

        Public Property Groups As CollectionBehaviorBase(Of GroupDescriptionBase)
            Get
                If _Groups Is Nothing Then
                    _Groups = New CollectionBehaviorBase(Of GroupDescriptionBase)
                End If
                ' Returns whatever Resolve gives for the stored collection, not the field itself.
                ' A property set to Nothing is replaced by a new empty collection on the next
                ' read.
                Return _Groups.Resolve(Of CollectionBehaviorBase(Of GroupDescriptionBase))()
            End Get
            Set(value As CollectionBehaviorBase(Of GroupDescriptionBase))
                _Groups = value
            End Set
        End Property
    End Class

    Public Enum TestModes
        NoTesting = 0
        TestAndStart = 1
        TestAndShutdown = 2
    End Enum
End Module
