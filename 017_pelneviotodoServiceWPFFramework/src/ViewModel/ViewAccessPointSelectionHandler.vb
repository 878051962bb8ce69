' Lets the user pick an access point from the AccessInformation model. The view passes the chosen
' AccessPointInfo to ConnectCommand, which hands it to LoginHandler.LoginAtAccessPoint.
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
    Public Class ViewAccessPointSelectionHandler
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase(Of AccessInformation)

        ''' <summary>
        ''' Must be assigned before ConnectCommand runs, because ExecuteConnectCommand calls it
        ''' without checking.
        ''' </summary>
        Public Property LoginHandler As ViewLoginHandler

        Private ReadOnly _ConnectCommand As New RelayCommand(Of AccessPointInfo)(AddressOf ExecuteConnectCommand)

        Public Sub New(modelObject As AccessInformation, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
            FocusedContent = True
            DesiredWidth = 600
        End Sub

        Public ReadOnly Property ConnectCommand As RelayCommand(Of AccessPointInfo)
            Get
                Return _ConnectCommand
            End Get
        End Property


        Private Sub ExecuteConnectCommand(obj As AccessPointInfo)
            LoginHandler.LoginAtAccessPoint(obj)
        End Sub


    End Class
End Namespace
