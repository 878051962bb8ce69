Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace Global.SemanticVersioning

    ''' <summary>
    ''' Semantic version "major.minor.patch[-prerelease][+build]" of project headers and resource
    ''' packages (the check-in dialog). Stored in JSON as its text.
    ''' </summary>
    <JsonConverter(GetType(SemVersion.TextConverter))>
    Public NotInheritable Class SemVersion
        Implements IComparable(Of SemVersion)

        ''' <summary>
        ''' The pattern is anchored at both ends. The three numbers are digits only, with no sign,
        ''' and the pre-release and build may hold letters, digits, dots and hyphens.
        ''' </summary>
        Private Shared ReadOnly Pattern As New Regex("^(\d+)\.(\d+)\.(\d+)(?:-([0-9A-Za-z.-]+))?(?:\+([0-9A-Za-z.-]+))?$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Numbers are not range-checked. A Nothing pre-release or build becomes "", so CompareTo
        ''' and ToString can test for "" instead of Nothing.
        ''' </summary>
        Public Sub New(major As Integer, minor As Integer, patch As Integer, Optional prerelease As String = "", Optional build As String = "")
            Me.Major = major
            Me.Minor = minor
            Me.Patch = patch
            Me.Prerelease = If(prerelease, "")
            Me.Build = If(build, "")
        End Sub

        Public ReadOnly Property Major As Integer
        Public ReadOnly Property Minor As Integer
        Public ReadOnly Property Patch As Integer
        Public ReadOnly Property Prerelease As String
        Public ReadOnly Property Build As String

        ''' <summary>
        ''' Reads "1.2.3", "1.2.3-beta.1" or "1.2.3-beta+42"; other text throws ArgumentException.
        ''' </summary>
        Public Shared Function Parse(version As String) As SemVersion
            ' Nothing is read as "", which fails the match and throws. Surrounding whitespace is
            ' trimmed first, so " 1.2.3 " parses.
            Dim m = Pattern.Match(If(version, "").Trim())
            If Not m.Success Then Throw New ArgumentException($"Invalid version '{version}'", NameOf(version))
            ' A group that did not match has the Value "", so a version without a pre-release or
            ' build stores "". A number too large for Integer makes Integer.Parse throw.
            Return New SemVersion(Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture),
                                  Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture),
                                  Integer.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture),
                                  m.Groups(4).Value, m.Groups(5).Value)
        End Function

        ''' <summary>
        ''' Precedence: major, minor and patch as numbers; a pre-release ranks below its release, and
        ''' pre-releases compare field by field, numbers as numbers and below text, a shorter list
        ''' of equal fields first. The build is not compared.
        ''' </summary>
        Public Function CompareTo(other As SemVersion) As Integer Implements IComparable(Of SemVersion).CompareTo
            ' other must not be Nothing, because its members are read directly.
            Dim c = Major.CompareTo(other.Major)
            If c = 0 Then c = Minor.CompareTo(other.Minor)
            If c = 0 Then c = Patch.CompareTo(other.Patch)
            ' Equal pre-release text ends the comparison, so 1.0.0+a and 1.0.0+b compare as 0.
            If c <> 0 OrElse Prerelease = other.Prerelease Then Return c
            ' When only one side has a pre-release, the side without one is the release and ranks
            ' higher. For example, 1.0.0 against 1.0.0-alpha gives 1.
            If Prerelease = "" OrElse other.Prerelease = "" Then Return If(Prerelease = "", 1, -1)
            Dim mine = Prerelease.Split("."c), theirs = other.Prerelease.Split("."c)
            For i = 0 To Math.Min(mine.Length, theirs.Length) - 1
                Dim a, b As Long
                ' NumberStyles.None accepts digits only, so "-1", "+1" and " 1" compare as text.
                Dim aIsNumber = Long.TryParse(mine(i), NumberStyles.None, CultureInfo.InvariantCulture, a)
                Dim bIsNumber = Long.TryParse(theirs(i), NumberStyles.None, CultureInfo.InvariantCulture, b)
                If aIsNumber AndAlso bIsNumber Then
                    c = a.CompareTo(b)
                ElseIf aIsNumber OrElse bIsNumber Then
                    ' A numeric field ranks below a text field. For example, "alpha.1" against
                    ' "alpha.beta" gives -1.
                    c = If(aIsNumber, -1, 1)
                Else
                    ' The comparison is ordinal, so upper case sorts before lower case: "Beta"
                    ' ranks below "alpha".
                    c = String.CompareOrdinal(mine(i), theirs(i))
                End If
                If c <> 0 Then Return c
            Next
            ' When all shared fields are equal, the list with fewer fields ranks first. For
            ' example, "alpha" ranks below "alpha.1".
            Return mine.Length.CompareTo(theirs.Length)
        End Function

        Public Overrides Function ToString() As String
            ' Invariant formatting gives text that Parse reads back unchanged.
            Dim text = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", Major, Minor, Patch)
            If Prerelease <> "" Then text &= "-" & Prerelease
            If Build <> "" Then text &= "+" & Build
            Return text
        End Function

        ''' <summary>
        ''' Writes the version as its text and reads it back with Parse.
        ''' </summary>
        Public Class TextConverter
            Inherits JsonConverter

            Public Overrides Function CanConvert(objectType As Type) As Boolean
                Return objectType Is GetType(SemVersion)
            End Function

            Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
                writer.WriteValue(value.ToString())
            End Sub

            Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
                ' A JSON null gives Nothing, and any other token is converted to text and parsed,
                ' so text that is no version throws.
                If reader.TokenType = JsonToken.Null Then Return Nothing
                Return Parse(CStr(reader.Value))
            End Function
        End Class
    End Class
End Namespace
