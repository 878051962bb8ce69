' Describes a library view as an XML-serializable object. XML attributes carry its identity,
' object types, paths, query and view options, while batch commands and setups are read as
' repeated child elements. List properties are created on first read, so BatchCommands and Setups
' never return Nothing. GetExpression gives the root filter expression, taken from the watcher
' when one is set and otherwise built from ObjectTypes.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.Command
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel.WFSyreniaController
Imports IDataGridCommon

Namespace ViewModel
    Public MustInherit Class LibraryDescriptorBase(Of TViewModel)
        Inherits ViewModelDescriptorBase(Of TViewModel)
        Implements ILibraryDescriptor

#Region "Properties"

        ''' <summary>
        ''' An empty value means no explicit ID; "*" asks for a fresh ID on every read.
        ''' </summary>
        Private _LibraryID As String = ""

        ''' <summary>
        ''' Gets the ID needed to assign this library.
        ''' </summary>
        <XmlAttribute("ID")>
        Public Property LibraryID As String Implements ILibraryDescriptor.LibraryID
            Get
                ' A "*" ID is never stored: each read returns a new GUID string, so two reads of
                ' the same descriptor give different IDs.
                If _LibraryID = "*" Then
                    Return Guid.NewGuid.ToString
                End If
                ' The default key is computed once and then cached. For example, ObjectTypes
                ' "Task" with SubObjectPath "" gives "Task#". If ObjectTypes is set after the
                ' first read, the cached key does not follow the change.
                If _LibraryID = "" Then _LibraryID = GetDefaultKey()
                Return _LibraryID
            End Get
            Set(value As String)
                _LibraryID = value
            End Set
        End Property

        <XmlAttribute>
        Public Property ViewGenerator As String Implements ILibraryDescriptor.ViewGenerator

        ''' <summary>
        ''' The XML attribute is named SubObject, not after the property. Likewise ID, ReadOnly and
        ''' AllowAdd map to LibraryID, IsReadOnly and ShowNewObjectControl, so these XML names must
        ''' stay fixed for existing descriptor files to load.
        ''' </summary>
        <XmlAttribute("SubObject")> _
        Public Property SubObjectPath As String = "" Implements ILibraryDescriptor.SubObjectPath

        <XmlAttribute("Paths")> _
        Public Property Paths As String = "*" Implements ILibraryDescriptor.Paths

        Private _BatchCommands As List(Of ManipulateObjectCommand)

        <XmlElement("BatchCommand", GetType(ManipulateObjectCommand))> _
        Public Property BatchCommands As List(Of ManipulateObjectCommand) Implements ILibraryDescriptor.BatchCommands
            Get
                ' Created on read when Nothing, so assigning Nothing through the setter just
                ' yields a new empty list on the next read.
                If _BatchCommands Is Nothing Then _BatchCommands = New List(Of ManipulateObjectCommand)
                Return _BatchCommands
            End Get
            Set(value As List(Of ManipulateObjectCommand))
                _BatchCommands = value
            End Set
        End Property

        Private _Setups As BehaviorCollection(Of LibrarySetup)

        <XmlElement("Setup", GetType(LibrarySetup))> _
        Public Property Setups As BehaviorCollection(Of LibrarySetup) Implements ILibraryDescriptor.Setups
            Get
                If _Setups Is Nothing Then _Setups = New BehaviorCollection(Of LibrarySetup)
                Return _Setups
            End Get
            Set(value As BehaviorCollection(Of LibrarySetup))
                _Setups = value
            End Set
        End Property

        Private _Fields As FieldCollection

        ''' <summary>
        ''' Gets the fields which are shown in the library view.
        ''' </summary>
        Public Property Fields As FieldCollection Implements ILibraryDescriptor.Fields
            Get
                If _Fields Is Nothing Then _Fields = New FieldCollection
                ' Returns the result of Resolve on the stored collection, not the stored instance
                ' itself. An unset collection is first created empty.
                Return _Fields.Resolve(Of FieldCollection)()
            End Get
            Set(value As FieldCollection)
                _Fields = value
            End Set
        End Property

        <XmlAttribute> _
        Public Property Query As String = ""

        <XmlAttribute>
        Public Property WatcherResource As String

        <XmlAttribute>
        Public Property ObjectTypes As String Implements ILibraryDescriptor.ObjectTypes

        <XmlAttribute>
        Public Property Paginate As Integer Implements ILibraryDescriptor.Paginate

        Private _Watcher As Watcher

        Public Property Watcher As Watcher Implements ILibraryDescriptor.Watcher
            Get
                ' Without a watcher this returns Nothing; otherwise the stored watcher is passed
                ' through Resolve on every read.
                If _Watcher IsNot Nothing Then Return _Watcher.Resolve(Of Watcher)()
                Return Nothing
            End Get
            Set(value As Watcher)
                _Watcher = value
            End Set
        End Property

        ''' <summary>
        ''' A watcher takes precedence: its Where expression is passed through
        ''' XMLHelper.CloneViaXMLSerializer before it is returned. Without a watcher, the expression
        ''' comes from RootExpression.FromDefinitions applied to ObjectTypes.
        ''' </summary>
        Public Function GetExpression() As RootExpression Implements ILibraryDescriptor.GetExpression
            If Watcher IsNot Nothing Then
                Return XMLHelper.CloneViaXMLSerializer(Of RootExpression)(Watcher.Where)
            Else
                Return RootExpression.FromDefinitions(ObjectTypes)
            End If
        End Function

        <XmlAttribute> _
        Public Property PreloadPaths As String Implements ILibraryDescriptor.PreloadPaths

        <XmlAttribute("ReadOnly")> _
        Public Property IsReadOnly As Boolean = False Implements ILibraryDescriptor.IsReadOnly

        <XmlAttribute("AllowAdd")>
        Public Property ShowNewObjectControl As Boolean = True Implements ILibraryDescriptor.ShowNewObjectControl

        <XmlAttribute>
        Public Property KeepUnique As Boolean = False Implements ILibraryDescriptor.KeepUnique

#End Region

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)


        ''' <summary>
        ''' Overridable so that subclasses can derive a different key. LibraryID caches whatever
        ''' this returns on its first read.
        ''' </summary>
        Protected Overridable Function GetDefaultKey() As String
            Return ObjectTypes & "#" & SubObjectPath
        End Function

        ''' <summary>
        ''' Parameterless constructor for subclasses. XmlSerializer requires a parameterless
        ''' constructor on every concrete type it creates.
        ''' </summary>
        Protected Sub New()
        End Sub

        Public Property PreloadRecursive As Boolean = False Implements ILibraryDescriptor.PreloadRecursive

    End Class

End Namespace
