''' <summary>
''' Base for a Job for cloud execution with defined input of <typeparamref name="TSubject"/>.
''' </summary>
''' <typeparam name="TSubject"></typeparam>
Public MustInherit Class JobDescriptionBase(Of TSubject)

    ''' <summary>
    ''' Class representing a subject of execution with its data
    ''' </summary>
    Public Class JobSubject
        Inherits AutoIdBase

        ''' <summary>
        ''' Data of type of owning Job
        ''' </summary>
        ''' <returns></returns>
        Public Property Data As TSubject

        ''' <summary>
        ''' Data keeps its default until set; RenderAsync sets it through an object initializer.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Subject items for this Description of the Job
    ''' </summary>
    ''' <returns></returns>
    Public Property Subjects As IEnumerable(Of JobSubject)

    ''' <summary>
    ''' Subjects is Nothing until set, and executing a job then throws as soon as the loop
    ''' starts.
    ''' </summary>
    Protected Sub New()
    End Sub
End Class
