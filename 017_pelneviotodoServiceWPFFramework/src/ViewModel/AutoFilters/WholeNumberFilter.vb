' Filters a column by exact whole-number equality with the text the user typed.
Imports System.Windows.Markup
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.Syrenia.Expressions
Imports IDataGridCommon
Namespace ViewModel.AutoFilters
    Public Class WholeNumberFilter
        Inherits InputTextFilterBase

        Private _pathInfo As PathInfo
        Public Sub New(sourceProvider As IDataGridPropertyProvider, pathInfo As PathInfo)
            MyBase.New(sourceProvider, pathInfo)

        End Sub

        Public Sub New(def As DefinitionInteger, provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.new(def, provider, path)
        End Sub

        ''' <summary>
        ''' With a definition, matching is handed to its Match using Equals. Without one, UserText
        ''' must parse as Long: "42" matches a value of 42, while "4.2" or empty text fail TryParse
        ''' and give False. Any exception, such as a value CLng cannot convert, also yields False
        ''' instead of propagating.
        ''' </summary>
        Public Overrides Function _Match(value As Object) As Boolean
            Try
                If SourceDefinition IsNot Nothing Then
                    Return SourceDefinition.Match(value, UserText, MatchTypes.Equals, MatchOptions.None)
                Else
                    Dim lUserValue As Long = 0

                    If Long.TryParse(UserText, lUserValue) Then
                        Return CLng(value) = lUserValue
                    Else
                        Return False
                    End If
                End If

            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
