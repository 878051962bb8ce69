Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.ViewModel
Imports System.Collections.Generic
Imports System.Windows.Media
Imports Xceed.Wpf.DataGrid

Namespace ViewModel

''' <summary>
''' Edits a style through a separate buffer: color choices change only the Preview copy, and
''' ApplyStyleCommand copies them into the real StyleModel and the client settings.
''' </summary>
Public Class ViewStyle
    Inherits ConfirmableObservableViewModelBase(Of StyleModel)

    Private _BufferStyle As StyleModel

    ''' <summary>
    ''' The buffer starts from the model's primary and accent color IDs, and those two model
    ''' property names are registered with Observe.
    ''' </summary>
    Public Sub New(modelObject As StyleModel, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
        _BufferStyle = New StyleModel
        _BufferStyle.LoadStyle(modelObject.PrimaryColorID, modelObject.AccentColorID)
        Observe("PrimaryColorID", "AccentColorID")
    End Sub

    Public ReadOnly Property Preview As StyleModel
        Get
            Return _BufferStyle
        End Get
    End Property

    ''' <summary>
    ''' Wraps one material color for the picker; its IsPrimary and IsAccent flags read and write the
    ''' parent's Preview, not the real style.
    ''' </summary>
    Public Class ViewMDColor
        Inherits ConfirmableViewModelBase(Of MDColor)

        Private _CurrentStyle As ViewStyle

        Public Sub New(modelObject As MDColor, viewStyle As ViewStyle)
            MyBase.New(modelObject, viewStyle.WorkspaceContext, Nothing)
            _CurrentStyle = viewStyle
        End Sub


        Friend Sub Refresh()
            RaisePropertyChanged("IsPrimary")
            RaisePropertyChanged("IsAccent")
        End Sub


        ''' <summary>
        ''' Any assignment makes this color the preview's primary and refreshes every color item, so
        ''' the previous choice reads False; for example, with colors A and B, setting B.IsPrimary
        ''' makes A.IsPrimary read False.
        ''' </summary>
        Public Property IsPrimary As Boolean
            Get
                Return _CurrentStyle.Preview.PrimaryColorID = Target.ID
            End Get
            Set(value As Boolean)
                _CurrentStyle.Preview.PrimaryColorID = Target.ID
                _CurrentStyle.Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Same rule as IsPrimary, applied to the preview's accent color.
        ''' </summary>
        Public Property IsAccent As Boolean
            Get
                Return _CurrentStyle.Preview.AccentColorID = Target.ID
            End Get
            Set(value As Boolean)
                _CurrentStyle.Preview.AccentColorID = Target.ID
                _CurrentStyle.Refresh()
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Every notified change triggers a full refresh, whatever propertyName is.
    ''' </summary>
    Public Overrides Sub _OnPropertyChanged(propertyName As String)
        Refresh()
    End Sub

    ''' <summary>
    ''' Reloads the preview style, then raises change notifications on every color item and on the
    ''' four derived properties so bindings read them again.
    ''' </summary>
    Private Sub Refresh()
        Preview.LoadStyle()
        For Each colorItem In Colors
            colorItem.Refresh()
        Next
        RaisePropertyChanged("PrimaryVariants")
        RaisePropertyChanged("AccentVariants")
        RaisePropertyChanged("PrimaryColor")
        RaisePropertyChanged("AccentColor")
    End Sub


    ''' <summary>
    ''' A new wrapper is built on each read for the preview's current primary color ID.
    ''' </summary>
    Public ReadOnly Property PrimaryColor As ViewMDColor
        Get
            Return New ViewMDColor(ExportResources.MDColor(Preview.PrimaryColorID), Me)
        End Get
    End Property

    Public ReadOnly Property AccentColor As ViewMDColor
        Get
            Return New ViewMDColor(ExportResources.MDColor(Preview.AccentColorID), Me)
        End Get
    End Property

    ''' <summary>
    ''' Built once from MDColor.MDColors on first read; Refresh walks this same list, so the first
    ''' Refresh also creates it.
    ''' </summary>
    Private _Colors As List(Of ViewMDColor)

    Public ReadOnly Property Colors As IEnumerable(Of ViewMDColor)
        Get
            If _Colors Is Nothing Then
                _Colors = New List(Of ViewMDColor)
                For Each c In MDColor.MDColors
                    _Colors.Add(New ViewMDColor(c, Me))
                Next
            End If

            Return _Colors
        End Get
    End Property

    Public ReadOnly Property PrimaryVariants As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            Return Preview.PrimaryVariants
        End Get
    End Property

    Public ReadOnly Property AccentVariants As IEnumerable(Of KeyValuePair(Of String, Color))
        Get
            Return Preview.AccentVariants
        End Get
    End Property

    Private _ApplyStyleCommand As New RelayCommand(AddressOf ApplyStyleExecute)

    Public ReadOnly Property ApplyStyleCommand As RelayCommand
        Get
            Return _ApplyStyleCommand
        End Get
    End Property

    ''' <summary>
    ''' Copies the preview IDs onto the real model and reloads it, then stores both IDs as strings
    ''' in the client settings, with the accent going to StyleSecondaryColor.
    ''' </summary>
    Private Sub ApplyStyleExecute()
        Target.PrimaryColorID = Preview.PrimaryColorID
        Target.AccentColorID = Preview.AccentColorID
        Target.LoadStyle()
        WPFServiceLocator.ClientSettings.StylePrimaryColor.Value = Preview.PrimaryColorID.ToString
        WPFServiceLocator.ClientSettings.StyleSecondaryColor.Value = Preview.AccentColorID.ToString
    End Sub

End Class

End Namespace
