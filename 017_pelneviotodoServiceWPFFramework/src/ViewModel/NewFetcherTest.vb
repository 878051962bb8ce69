' Drives a test view that loads object collections by definition string. Each run of
' GetFromDefinitionCommand asks ObjectLoadService for all objects matching the definition,
' honoring UseCollectionCache, then appends the result to Collections and selects it.
' SelectedCollection and SelectedObject hold the view's current choices, and Settings exposes the
' default loader settings.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports System.Xml.Serialization
Imports pelnevio.todoService.Common.ViewModel


Namespace ViewModel


Public Class NewFetcherTest
    Inherits pelnevio.todoService.Common.ViewModel.ViewModelBase


    ''' <summary>
    ''' The descriptor serializes as an XML element named Fetcher, with Definition written as an
    ''' attribute.
    ''' </summary>
    <XmlType("Fetcher")>
    Public Class Descriptor
        Inherits pelnevio.todoService.ViewModel.ViewModelDescriptorBase(Of NewFetcherTest)

        <XmlAttribute>
        Public Property Definition As String
    End Class

    Public Sub New(desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub


    Public ReadOnly Property Collections As ObservableCollection(Of ViewServiceObjectCollection) = New ObservableCollection(Of ViewServiceObjectCollection)

    Public ReadOnly Property GetFromDefinitionCommand As ICommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of String)(AddressOf GetFromDefinitionExecute)

    Private _UseCollectionCache As Boolean = False
    Public Property UseCollectionCache As Boolean
        Get
            Return _UseCollectionCache
        End Get
        Set(value As Boolean)
            [Set](Function() UseCollectionCache, _UseCollectionCache, value)
        End Set
    End Property

    Private Sub GetFromDefinitionExecute(def As String)
        ' The cache flag is read at execution time, so toggling UseCollectionCache affects only
        ' later loads.
        Dim Collection = TodoServiceLocator.GetService(Of ObjectLoadService).GetAllByDefinition(def, UseCollectionCache)
        ' The title is set to the definition text. Repeated runs with the same definition add
        ' another collection rather than replacing the earlier one.
        Collection.Title = def
        Collections.Add(Collection)

        SelectedCollection = Collection
    End Sub

    Private _SelectedCollection As ViewServiceObjectCollection
    Public Property SelectedCollection As ViewServiceObjectCollection
        Get
            Return _SelectedCollection
        End Get
        Set(value As ViewServiceObjectCollection)
            [Set](Function() SelectedCollection, _SelectedCollection, value)
        End Set
    End Property

    Private _SelectedObject As ViewServiceObject
    Public Property SelectedObject As ViewServiceObject
        Get
            Return _SelectedObject
        End Get
        Set(value As ViewServiceObject)
            [Set](Function() SelectedObject, _SelectedObject, value)
        End Set
    End Property

    Public ReadOnly Property Settings As ReactiveItemLoaderSettings
        Get
            ' Every read returns ReactiveItemLoaderSettings.Default; this view keeps no settings
            ' of its own.
            Return ReactiveItemLoaderSettings.Default
        End Get
    End Property

    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        Throw New NotImplementedException()
    End Sub
End Class

End Namespace
