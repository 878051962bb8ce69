Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.ViewModel
Imports Microsoft.Azure.Documents
Imports System.Xml.Serialization
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel

    Public Class ViewItemLoader
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase

        ''' <summary>
        ''' The database the documents are loaded from.
        ''' </summary>
        Public ReadOnly Property Target As CustomerDB

        Public Sub New(modelObject As CustomerDB, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(desc)
            Target = modelObject
            WorkspaceContext = displayContext
        End Sub

        ''' <summary>
        ''' The default query text filters on the _INF.DocumentStatus field of each document, with c
        ''' as the document alias, and it is wrapped in a new StringQuery on every load.
        ''' </summary>
        Private _WhereClause As String = "c._INF.DocumentStatus = 1"

        Public Property WhereClause As String
            Get
                Return _WhereClause
            End Get
            Set(value As String)
                [Set](NameOf(WhereClause), _WhereClause, value)
            End Set
        End Property

        Private _UseCache As Boolean = True

        Public Property UseCache As Boolean
            Get
                Return _UseCache
            End Get
            Set(value As Boolean)
                [Set](NameOf(UseCache), _UseCache, value)
            End Set
        End Property

        Private _SimulatedCacheMisses As Integer

        Public Property SimulatedCacheMisses As Integer
            Get
                Return _SimulatedCacheMisses
            End Get
            Set(value As Integer)
                [Set](NameOf(SimulatedCacheMisses), _SimulatedCacheMisses, value)
            End Set
        End Property

        ''' <summary>
        ''' Filled one item at a time by OnItemRecieved and emptied at the start of each load, so it
        ''' holds only the latest run's documents.
        ''' </summary>
        Public ReadOnly Property Results As New ObservableCollection(Of ResultWrapper)

        Private _ItemLoader As DocumentLoader(Of Document)

        Public Property ItemLoader As DocumentLoader(Of Document)
            Get
                Return _ItemLoader
            End Get
            Set(value As DocumentLoader(Of Document))
                [Set](NameOf(ItemLoader), _ItemLoader, value)
            End Set
        End Property

        Private _LoadCommand As ICommand = New RelayCommand(AddressOf LoadExecute)

        Public ReadOnly Property LoadCommand As ICommand
            Get
                Return _LoadCommand
            End Get
        End Property

        ''' <summary>
        ''' Results is cleared before the new loader is created so that items from an earlier query
        ''' never mix with the new ones; the loader is stored in ItemLoader before it runs.
        ''' </summary>
        Private Sub LoadExecute()
            Results.Clear()
            ItemLoader = Target.GetLoader(Of Document)(New StringQuery(WhereClause), AddressOf OnItemRecieved)
            ItemLoader.Execute( , True)
        End Sub

        ''' <summary>
        ''' Runs synchronously for each delivered document and returns an already completed task to
        ''' fit the loader's asynchronous callback signature.
        ''' </summary>
        Private Function OnItemRecieved(item As Document) As Task
            Results.Add(New ResultWrapper(item))
            Return Task.CompletedTask
        End Function

        Public Class ResultWrapper

            Private _Obj As Document

            Public Property Json As String
                Get
                    Return _Obj.ToString
                End Get
                Set(value As String)

                End Set
            End Property

            ''' <summary>
            ''' An empty string marks the label as not yet built, and once ID has composed it, later
            ''' reads return the cached text; for DefinitionID D1 and DocumentID 42 the label is
            ''' "D1: 42".
            ''' </summary>
            Private _ID As String = ""

            Public ReadOnly Property ID As String
                Get
                    If _ID = "" Then
                        Dim metaInf = _Obj.GetPropertyValue(Of pelnevio.Common.Utilities.Json.MetaInformation)("_INF")
                        _ID = $"{metaInf.DefinitionID}: {metaInf.DocumentID}"
                    End If
                    Return _ID
                End Get
            End Property

            Sub New(obj As Document)
                With Me
                    ._Obj = obj
                End With
            End Sub


            Public Overrides Function ToString() As String
                Return ID
            End Function

        End Class


        <XmlType("Loader")>
        Public Class Descriptor
            Inherits ViewModelDescriptorBase(Of ViewItemLoader)

            Protected Overrides Function _GetModel(context As WorkspaceContext) As Object
                Return Common.TodoServiceLocator.CustomerDB
            End Function


        End Class


    End Class


End Namespace
