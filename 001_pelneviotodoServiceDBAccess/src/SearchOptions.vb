' Describes a quick search over stored documents and turns it into query text. Init builds the
' shared DefaultSearch from a definition collection, taking each DefinitionObject with its
' quick-search fields set to begin-with matching; DefaultSearch throws until Init has run.
' ToQueryString combines the search text in exp with each definition's fields into one condition
' and hands it to Snippets.CurrentDatabaseIDs. The integer properties mode and m stand in for the
' JSON-ignored enum properties when options are serialized.
Imports System.Collections.Generic
Imports pelnevio.todoService.Definition
Imports pelnevio.Common.Utilities.Json
Imports Newtonsoft.Json

Public Class SearchOptions
    Public Shared Sub Init(def As DefinitionCollection, maxResults As Integer)
        _DefaultSearch = New SearchOptions(def) With {.max = maxResults}
    End Sub
    Public Shared ReadOnly Property DefaultSearch As SearchOptions
        Get
            If _DefaultSearch Is Nothing Then Throw New NullReferenceException("Default Search was not initialized")
            Return _DefaultSearch
        End Get
    End Property
    Private Shared _DefaultSearch As SearchOptions

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Items that are not DefinitionObject are skipped, so they never appear in the generated
    ''' condition.
    ''' </summary>
    Public Sub New(fromDefinition As DefinitionCollection)
        opt = New SearchSettingOptions With {.def = New List(Of DefinitionOptions)}
        For Each it As DefinitionBase In fromDefinition.Items
            If TypeOf it Is DefinitionObject Then
                opt.def.Add(New DefinitionOptions(it))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Integer view of SearchMode for JSON; incoming values are cast to the enum without a range
    ''' check.
    ''' </summary>
    Public Property mode As Integer
        Get
            Return SearchMode
        End Get
        Set(value As Integer)
            SearchMode = CType(value, SearchModes)
        End Set
    End Property

    Private Function ToField(fieldid As String) As String
        Return $"c._DAT['{ToLiteral(fieldid)}']._v"
    End Function

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped, so the backslash added for a quote is not
    ''' doubled again: O'Neil becomes O\'Neil.
    ''' </summary>
    Private Shared Function ToLiteral(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' The text is trimmed and lowercased before escaping, so " Foo " searches for 'foo'. For
    ''' definition d with begin-with field name this gives ((c._INF.DefinitionID = 'd') AND
    ''' (StartsWith(Lower(c._DAT['name']._v),'foo'))). Field conditions within a definition are
    ''' joined by OR, and so are the definitions. Definitions without fields add nothing, and a
    ''' match option outside the three enum values adds no condition.
    ''' </summary>
    Public Function ToQueryString() As String
        Dim q As String = ToLiteral(exp.ToLower.Trim)
        Dim condList As New List(Of String)

        For Each definition As DefinitionOptions In opt.def
            Dim defCond As New List(Of String)
            If definition.fields.Count > 0 Then


                For Each field As FieldOptions In definition.fields
                    Dim f = ToField(field.id)
                    Select Case field.opt.MatchOption
                        Case FieldMatchOptions.BeginsWith
                            defCond.Add($"StartsWith(Lower({f}),'{q}')")
                        Case FieldMatchOptions.EndsWith
                            defCond.Add($"EndsWith(Lower({f}),'{q}')")
                        Case FieldMatchOptions.Full
                            defCond.Add($"Lower({f}) = '{q}'")
                    End Select
                Next
                condList.Add($"((c._INF.DefinitionID = '{ToLiteral(definition.id)}') AND ({String.Join(" OR ", defCond)}))")
            End If

        Next
        ' The condition is ANDed onto the current-status filter already in CurrentDatabaseIDs, and
        ' TOP is max + 1, so max 50 requests 51 rows.
        Return New Snippets.SmartSnippet(Snippets.CurrentDatabaseIDs).Where(String.Join(" OR ", condList)).Top(max + 1).ToString

    End Function

    Property max As Integer
    Property exp As String
    Property opt As SearchSettingOptions

    Enum SearchModes
        CountOnly
        IdentityOnly
        FullData
    End Enum
    <JsonIgnore>
    Property SearchMode As SearchModes = SearchModes.IdentityOnly

    Public Class DefinitionOptions
        Public Sub New()
        End Sub
        Public Sub New(fromDef As DefinitionObject)
            id = fromDef.ID
            fields = New List(Of FieldOptions)
            For Each field In fromDef.QuickSearchFields
                fields.Add(New FieldOptions(field))
            Next
        End Sub

        Property id As String
        Property fields As IList(Of FieldOptions)
    End Class

    Public Class FieldOptions
        Public Sub New()
        End Sub
        Public Sub New(fromDef As DefinitionFieldBase)
            id = fromDef.ID
            ' Begin-with is the default here, whereas a bare FieldSearchOptions defaults to Full.
            opt = New FieldSearchOptions With {.MatchOption = FieldMatchOptions.BeginsWith}
        End Sub

        Property id As String
        Property opt As FieldSearchOptions
    End Class


    Public Class SearchSettingOptions
        Public Sub New()
        End Sub
        Property def As IList(Of DefinitionOptions)
    End Class

    Enum FieldMatchOptions
        EndsWith = -1
        Full = 0
        BeginsWith = 1
    End Enum

    Public Class FieldSearchOptions
        Property m As Integer
            Get
                Return CType(MatchOption, Integer)
            End Get
            Set(value As Integer)
                MatchOption = CType(value, FieldMatchOptions)
            End Set
        End Property
        <JsonIgnore>
        Property MatchOption As FieldMatchOptions = FieldMatchOptions.Full
    End Class
End Class
