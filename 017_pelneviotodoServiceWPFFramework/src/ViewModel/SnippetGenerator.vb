' Developer tool that offers a snippet library and a list generator. The library is parsed from
' the embedded "snippets.xml" resource once and shared by every instance. Each instance gets its
' own ListGenerator and the same fixed ID.
Imports Newtonsoft.Json
Imports pelnevio.Common.Logging
Imports pelnevio.Common.ObjectDefinitions
Imports pelnevio.Common.ObjectModel
Imports pelnevio.Common.Utilities.Aggregator
Imports pelnevio.Common.Utilities.XMLHelper
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports GalaSoft.MvvmLight.CommandWpf
Imports NLog
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows
Imports pelnevio.Common.WPFControls

Namespace ViewModel
Public Class SnippetGenerator
    Inherits DeveloperToolBase


    Private Shared _SnippetLibrary As EditorSnippets
    Public ReadOnly Property SnippetLibrary As EditorSnippets
        Get
            ' Parsed lazily on first access and cached in the shared field. First throws if no
            ' resource is named "snippets.xml".
            If _SnippetLibrary Is Nothing Then
                _SnippetLibrary = DeserializeFromString(Of EditorSnippets)(CosmosDBResources.Resources.GetXML().First(Function(r) r.FileName = "snippets.xml").Body)
            End If
            Return _SnippetLibrary
        End Get
    End Property

    Private _ListGenerator As New ListGenerator()
    Public ReadOnly Property ListGenerator() As ListGenerator
        Get
            Return _ListGenerator
        End Get
    End Property

    Public Sub New()
        ' Every instance receives this same fixed ID string.
        _ID = "189935C4-73F5-453A-8F6D-862066AACEBF"
    End Sub

End Class


End Namespace
