' Exposes a text field directly as a String with an empty fallback. It also offers a lazily
' created list of choices, but only when the field's definition has the AutoCollect text flag.
Imports pelnevio.todoService.Common.ViewModel
Imports System.Collections.ObjectModel

Namespace ViewModel
Public Class ViewServiceValueString
    Inherits ViewServiceValueBaseDirect(Of String, Definition.DefinitionText)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, "")
    End Sub

    Private _Tried As Boolean = False
    Private _IsAutoCollect As Boolean
    Public ReadOnly Property IsAutoCollect As Boolean
        Get
            ' The flag is looked up once; if the lookup throws, the failure is swallowed, the flag
            ' stays False and the lookup is not retried.
            If Not _Tried Then
                Try
                    _IsAutoCollect = DirectCast(_SourceViewProperty.Definition, pelnevio.todoService.Definition.DefinitionText).TextFlags.HasFlag(Enumerations.TextFieldFlags.AutoCollect)
                Catch ex As Exception

                End Try
                _Tried = True
            End If
            Return _IsAutoCollect
        End Get
    End Property

    Private _Choices As ObservableCollection(Of String)

    ''' <summary>
    ''' Stays Nothing for fields without AutoCollect.
    ''' </summary>
    Public ReadOnly Property Choices As ObservableCollection(Of String)
        Get
            If IsAutoCollect AndAlso _Choices Is Nothing Then
                _Choices = New ObservableCollection(Of String)
            End If
            Return _Choices
        End Get
    End Property


End Class
End Namespace
