Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Namespace Expressions
''' <summary>
''' A leaf expression that compares with one value. TextValue is the value as written; Value is
''' that value resolved through the value provider (resource name, parameter name or TextValue).
''' Also holds the comparison rules that field definitions share.
''' </summary>
Public MustInherit Class MatchBase
    Inherits ExpressionBase
    Implements IResolvableValue

    <XmlText>
    Public Property TextValue As String = ""

    <XmlAttribute>
    Public Property Options As MatchOptions = MatchOptions.None

    <XmlAttribute>
    Public Property ValueResourceName As String = "" Implements IResolvableValue.ValueResourceName

    <XmlAttribute>
    Public Property ParameterName As String = "" Implements IResolvableValue.ParameterName

    <XmlIgnore>
    Public ReadOnly Property Value As String
        Get
            Dim provider = GetValueProvider()
            If provider Is Nothing Then Return TextValue
            Dim resolved = provider.GetValue(Me, TextValue)
            If resolved Is Nothing Then Return Nothing
            Return resolved.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Splits a comma-separated list. Entries are trimmed unless NoWhitespacetrimming is set;
    ''' empty entries are dropped. Nothing gives an empty list.
    ''' </summary>
    Public Shared Function ExplodeToStrings(value As String, options As MatchOptions) As IEnumerable(Of String)
        If value Is Nothing Then Return New List(Of String)
        Dim parts As IEnumerable(Of String) = value.Split(","c)
        If Not options.HasFlag(MatchOptions.NoWhitespacetrimming) Then parts = parts.Select(Function(p) p.Trim())
        Return parts.Where(Function(p) p <> "").ToList()
    End Function

    ''' <summary>
    ''' As ExplodeToStrings, each entry read as a whole number; an entry that is none throws.
    ''' </summary>
    Public Shared Function ExplodeToLong(value As String, options As MatchOptions) As IEnumerable(Of Long)
        Return ExplodeToStrings(value, options).Select(Function(p) Long.Parse(p.Trim(), CultureInfo.InvariantCulture)).ToList()
    End Function

    ''' <summary>
    ''' As ExplodeToStrings, each entry read as a number with a decimal point; an entry that is
    ''' none throws.
    ''' </summary>
    Public Shared Function ExplodeToDouble(value As String, options As MatchOptions) As IEnumerable(Of Double)
        Return ExplodeToStrings(value, options).Select(Function(p) Double.Parse(p.Trim(), CultureInfo.InvariantCulture)).ToList()
    End Function

    ''' <summary>
    ''' Compares value (the stored one) with withValue. Case is ignored unless RespectCase is set,
    ''' and both are trimmed unless NoWhitespacetrimming is set. MatchAnyFromList/MatchAllFromList
    ''' take withValue as a list: any/every entry must match. MoreThan means value sorts after
    ''' withValue. Match types without a meaning for text give False.
    ''' </summary>
    Public Shared Function MatchString(value As String, withValue As String, matchType As MatchTypes, options As MatchOptions) As Boolean
        If options.HasFlag(MatchOptions.MatchAnyFromList) OrElse options.HasFlag(MatchOptions.MatchAllFromList) Then
            Dim oneByOne = options And Not (MatchOptions.MatchAnyFromList Or MatchOptions.MatchAllFromList)
            Dim entries = ExplodeToStrings(withValue, options)
            If options.HasFlag(MatchOptions.MatchAllFromList) Then
                Return entries.All(Function(e) MatchString(value, e, matchType, oneByOne))
            End If
            Return entries.Any(Function(e) MatchString(value, e, matchType, oneByOne))
        End If

        If value Is Nothing Then value = ""
        If withValue Is Nothing Then withValue = ""
        If Not options.HasFlag(MatchOptions.NoWhitespacetrimming) Then
            value = value.Trim()
            withValue = withValue.Trim()
        End If
        Dim comparison = If(options.HasFlag(MatchOptions.RespectCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)

        Select Case matchType
            Case MatchTypes.Equals
                Return String.Equals(value, withValue, comparison)
            Case MatchTypes.StartsWith
                Return value.StartsWith(withValue, comparison)
            Case MatchTypes.EndsWith
                Return value.EndsWith(withValue, comparison)
            Case MatchTypes.Contains
                Return value.IndexOf(withValue, comparison) >= 0
            Case MatchTypes.Matches
                Dim regexOptions = If(options.HasFlag(MatchOptions.RespectCase), Text.RegularExpressions.RegexOptions.None, Text.RegularExpressions.RegexOptions.IgnoreCase)
                Return Regex.IsMatch(value, withValue, regexOptions)
            Case MatchTypes.MoreThan
                Return String.Compare(value, withValue, comparison) > 0
            Case MatchTypes.LessThan
                Return String.Compare(value, withValue, comparison) < 0
            Case MatchTypes.IsEmpty
                Return value = ""
            Case MatchTypes.EqualsAny
                Return ExplodeToStrings(withValue, options).Any(Function(e) String.Equals(value, e, comparison))
            Case MatchTypes.ContainsAny
                Return ExplodeToStrings(withValue, options).Any(Function(e) value.IndexOf(e, comparison) >= 0)
            Case MatchTypes.ContainsAll
                Return ExplodeToStrings(withValue, options).All(Function(e) value.IndexOf(e, comparison) >= 0)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compares value (the stored one) with withValue: Equals, MoreThan (value is greater),
    ''' LessThan (value is smaller), BeforeDate (value is smaller or equal), AfterDate (value is
    ''' greater or equal). Other match types give False.
    ''' </summary>
    Public Shared Function MatchNumber(value As Double, withValue As Double, matchType As MatchTypes, options As MatchOptions) As Boolean
        Select Case matchType
            Case MatchTypes.Equals
                Return value = withValue
            Case MatchTypes.MoreThan
                Return value > withValue
            Case MatchTypes.LessThan
                Return value < withValue
            Case MatchTypes.BeforeDate
                Return value <= withValue
            Case MatchTypes.AfterDate
                Return value >= withValue
        End Select
        Return False
    End Function
End Class

''' <summary>
''' Matches when the subject's definition ID fits Value; a value with "*" is a prefix pattern that
''' the subject resolves (see DefinitionBase.IsLike).
''' </summary>
Public Class MatchDefinition
    Inherits MatchBase

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return Task.FromResult(subject.MatchDefinition(Value))
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class

''' <summary>
''' Value is the document status as a whole number.
''' </summary>
Public Class MatchDocumentStatus
    Inherits MatchBase

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return Task.FromResult(subject.MatchDocumentStatus(Integer.Parse(Value, CultureInfo.InvariantCulture)))
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
