' A view model that holds two other view models for a paired display, plus an untyped controller
' object. PrimaryView and SecondaryView raise change notifications when assigned;
' DualViewController does not.
Namespace ViewModel
Public Class DualViewModelBase
    Inherits ViewModelBase

    Private _SecondaryView As ViewModelBase
    Private _PrimaryView As ViewModelBase

    Private _DualViewController As Object
    Public Sub New()
        ' Passing Nothing skips AssignDescriptor, so FromDescriptor stays Nothing and DesiredWidth
        ' keeps its default of 600.
        MyBase.New(Nothing)

    End Sub

    Public Property PrimaryView As ViewModelBase
        Get
            Return _PrimaryView
        End Get
        Set(value As ViewModelBase)
            _PrimaryView = value
            RaisePropertyChanged("PrimaryView")
        End Set
    End Property

    Public Property SecondaryView As ViewModelBase
        Get
            Return _SecondaryView
        End Get
        Set(value As ViewModelBase)
            _SecondaryView = value
            RaisePropertyChanged("SecondaryView")
        End Set
    End Property


    Public Property DualViewController As Object
        Get
            Return _DualViewController
        End Get
        Set(value As Object)
            _DualViewController = value
        End Set
    End Property

    ''' <summary>
    ''' Confirmation is not supported here; any call through GetConfirmation throws.
    ''' </summary>
    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        Throw New NotImplementedException()
    End Sub
End Class
End Namespace
