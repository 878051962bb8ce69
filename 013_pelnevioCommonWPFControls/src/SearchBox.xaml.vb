' A search input that reacts to delayed typing and special keys. If AutoFireHandler is set, those
' events go to it; otherwise SearchNow sends a SearchPattern through the IMessenger service under
' Token, and again under ElementName if one is given. Searchables registered through Register
' listen on the same Token. The first read of Token fixes a GUID when none is set, so Token must
' be assigned before any Register or search that needs it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports Xceed.Wpf.Toolkit.Core.Input

Public Class SearchBox
    Implements IAutoFireTextBoxHandler, ISearchService

    ''' <summary>
    ''' An empty or Nothing value makes the Token getter create and keep a new GUID, so every later
    ''' read returns that GUID.
    ''' </summary>
    Private _Token As String
    Private _ElementName As String


#Region "Properties/DepProperties"
    ''' <summary>
    ''' When set, it replaces SearchNow for both typing and special keys.
    ''' </summary>
    Property AutoFireHandler As IAutoFireTextBoxHandler
        Get
            Return DirectCast(GetValue(AutoFireHandlerProperty), IAutoFireTextBoxHandler)
        End Get
        Set(ByVal value As IAutoFireTextBoxHandler)
            SetValue(AutoFireHandlerProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoFireHandlerProperty As DependencyProperty =
        DependencyProperty.Register("AutoFireHandler", GetType(IAutoFireTextBoxHandler), GetType(SearchBox),
            New PropertyMetadata(Nothing))

    Public Property SearchText As String
        Get
            Return GetValue(SearchTextProperty)
        End Get
        Set(value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SearchTextProperty As DependencyProperty =
        DependencyProperty.Register("SearchText", GetType(String), GetType(SearchBox), New PropertyMetadata(""))

    Public Property WatermarkText As String
        Get
            Return GetValue(WatermarkTextProperty)
        End Get
        Set(value As String)
            SetValue(WatermarkTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly WatermarkTextProperty As DependencyProperty =
        DependencyProperty.Register("WatermarkText", GetType(String), GetType(SearchBox),
            New PropertyMetadata("Suchbegriff"))
#End Region


    ''' <summary>
    ''' The pattern carries the current SearchText and this box as its Source. A recipient
    ''' registered under both Token and ElementName receives it twice.
    ''' </summary>
    Private Sub SearchNow()
        Dim searchPattern As New SearchPattern With {
            .UserProvidedSearchText = SearchText,
            .Source = Me
        }
        ' By case sending to all registered Views (based on Token)
        TodoServiceLocator.GetService(Of IMessenger)().Send(Of SearchPattern)(searchPattern, Token)
        ' ... and for a specified named element
        If ElementName <> "" Then
            TodoServiceLocator.GetService(Of IMessenger)().Send(Of SearchPattern)(searchPattern, ElementName)
        End If
    End Sub

    Property Token As String
        Set(value As String)
            _Token = value
        End Set
        Get
            If _Token = "" Then
                ' Default to GUID
                _Token = Guid.NewGuid().ToString()
            End If
            Return _Token
        End Get
    End Property

    Property ElementName As String
        Set(value As String)
            _ElementName = value
        End Set
        Get
            Return _ElementName
        End Get
    End Property


    ''' <summary>
    ''' Event triggert mit Verzögerung nach der Eingabe eines Buchstabens. Verzögerung wird geresetet bei neuem Buchstaben.
    ''' </summary>
    Public Sub TextBoxAutoFired(sender As Object, e As TextBoxAutoFiredEventArgs) Implements IAutoFireTextBoxHandler.TextBoxAutoFired
        ' The external handler takes precedence; the built-in search runs only when no handler is
        ' set.
        If AutoFireHandler IsNot Nothing Then
            AutoFireHandler.TextBoxAutoFired(sender, e)
        Else
            SearchNow()
        End If
    End Sub


    Public Sub TextBoxSpecialKeyStroke(sender As Object, e As AutoFireSpecialKeyEventArgs) Implements IAutoFireTextBoxHandler.TextBoxSpecialKeyStroke
        ' Clearing first means the search or the forwarded event that follows already sees empty
        ' text after Escape.
        If e.Key = Key.Escape Then SearchText = ""

        If AutoFireHandler IsNot Nothing Then
            ' Special keys reach the handler as a synthetic auto-fire with Init False, so it
            ' cannot tell them apart from typing.
            AutoFireHandler.TextBoxAutoFired(sender, New TextBoxAutoFiredEventArgs With {.Init = False, .TextBox = _TextBox})
        Else
            SearchNow()
        End If
    End Sub


    ''' <summary>
    ''' Helper, registriert searchable zuu SearchService der View.
    ''' Hinweis: Die Zuordnung erfolg anhand der Registrierten Token (string): View (SearchService) registriert Token auf SearchableViewModel (Token erhält SearchService aus searchbox). Viewmodel kann bei "SearchPattern" darauf reagieren.
    ''' </summary>
    Public Sub Register(searchable As ISearchable) Implements ISearchService.Register
        ' Registers under the current Token, creating the GUID if needed; each SearchPattern sent
        ' under that token then calls the searchable's TriggerSearch.
        TodoServiceLocator.GetService(Of IMessenger)().Register(Of SearchPattern)(searchable, Token,
            AddressOf searchable.TriggerSearch)
    End Sub


    Public Sub Reset() Implements ISearchService.Reset
        ' Only clears the text; no search is sent from here.
        SearchText = ""
    End Sub
End Class

''' <summary>
''' Passed to auto-fire handlers, carrying the text box involved and an Init flag that SearchBox
''' sets to False when forwarding.
''' </summary>
Public Class TextBoxAutoFiredEventArgs
    Inherits EventArgs

    Public Property TextBox As TextBox
    Public Property Init As Boolean = False
End Class
