' Gives an editor one surface for editable text, with abstract Text and Save. The file wrapper
' reads its file on first access and writes back only text that was loaded or set. The string
' wrapper keeps text in memory, and its Save does nothing. DefinitionEditorWrapper starts from a
' definition's RawXML and keeps that definition beside the text, and saving writes nothing back to
' it.
Imports System.IO
Imports pelnevio.todoService.Definition

Public Class DefinitionEditorWrapper
    Inherits TextStringEditorWrapper

    Public Sub New(def As DefinitionBase)
        MyBase.New(def.RawXML)
        Definition = def
    End Sub

    Public Property Definition As DefinitionBase
End Class

Public MustInherit Class TextEditorWrapperBase

    Public MustOverride Property Text As String
    Public MustOverride Sub Save()

    Public Property FileName As String

    Private _BasePath As String
    Public Property BasePath As String
        Get
            ' Both Nothing and "" count as empty here. For example, FileName "docs\note.txt" gives
            ' "docs". The result is cached, so a later FileName change does not update BasePath.
            If _BasePath = "" Then
                _BasePath = Path.GetDirectoryName(FileName)
            End If
            Return _BasePath
        End Get
        Set(value As String)
            _BasePath = value
        End Set
    End Property
End Class

Public Class TextFileEditorWrapper
    Inherits TextEditorWrapperBase

    Private _Loaded As Boolean = False
    Private _Text As String
    Public Overrides Property Text As String
        Get
            If Not _Loaded Then
                ' The first read loads the file. Setting Text before any read skips loading
                ' entirely.
                _Text = File.ReadAllText(FileName)
                _Loaded = True
            End If
            Return _Text
        End Get
        Set(value As String)
            _Text = value
            _Loaded = True
        End Set
    End Property


    Public Overrides Sub Save()
        ' A wrapper whose Text was never read or set does not overwrite its file.
        If _Loaded Then File.WriteAllText(FileName, _Text)
    End Sub
End Class

Public Class TextStringEditorWrapper
    Inherits TextEditorWrapperBase

    Private _Text As String
    Public Overrides Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
        End Set
    End Property


    Public Sub New(text As String)
        _Text = text
    End Sub


    Public Overrides Sub Save()

    End Sub
End Class
