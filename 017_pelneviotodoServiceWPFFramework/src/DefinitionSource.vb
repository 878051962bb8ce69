' Wraps one definition together with the collection it belongs to, its source path and a reference
' name, and exposes each as a bindable property that notifies on change. The constructor fills all
' four, and an editor wrapper over the root collection is built on first request.
Imports GalaSoft.MvvmLight

Imports pelnevio.Common.Utilities

Public Class DefinitionSource
    Inherits ObservableObject


    ''' <summary>
    ''' Reads definition.SourcePath, so definition must not be Nothing. FilePath keeps that value
    ''' and is not updated if Definition is replaced later.
    ''' </summary>
    Public Sub New(definition As Definition.DefinitionBase, rootDefinition As Definition.DefinitionCollection, reference As String)
        Me.RootDefinition = rootDefinition
        Me.Definition = definition
        Me.FilePath = definition.SourcePath
        Me.FileReferenceName = reference
    End Sub

#Region "Properties"
    Public Property RootDefinition As Definition.DefinitionCollection
        Set(Value As Definition.DefinitionCollection)
            ' MvvmLight's Set stores the value and raises PropertyChanged only when it differs
            ' from the current field.
            [Set](Of Definition.DefinitionCollection)(Function() RootDefinition, _RootDefinition, Value)
        End Set
        Get
            Return _RootDefinition
        End Get
    End Property
    Private _RootDefinition As Definition.DefinitionCollection

    Public Property FilePath As String
        Set(Value As String)
            [Set](Of String)(Function() FilePath, _FilePath, Value)
        End Set
        Get
            Return _FilePath
        End Get
    End Property
    Private _FilePath As String

    Public Property FileReferenceName As String
        Set(Value As String)
            [Set](Of String)(Function() FileReferenceName, _FileReferenceName, Value)
        End Set
        Get
            Return _FileReferenceName
        End Get
    End Property
    Private _FileReferenceName As String

    Public Property Definition As Definition.DefinitionBase
        Set(Value As Definition.DefinitionBase)
            [Set](Of Definition.DefinitionBase)(Function() Me.Definition, _Definition, Value)
        End Set
        Get
            Return _Definition
        End Get
    End Property
    Private _Definition As Definition.DefinitionBase
#End Region ' Properties


    Public ReadOnly Property FileEditorWrapper As DefinitionEditorWrapper
        Get
            ' Built once from whatever RootDefinition holds at first access. Replacing
            ' RootDefinition later leaves the old wrapper in place and raises no change
            ' notification for this property.
            If _FileEditorWrapper Is Nothing Then
                _FileEditorWrapper = New DefinitionEditorWrapper(RootDefinition)
            End If

            Return _FileEditorWrapper
        End Get
    End Property
    Private _FileEditorWrapper As DefinitionEditorWrapper


End Class
