' Base for numeric fields of type T that adds Min/Max bounds, stored as text attributes, and
' numeric matching. Subclasses supply Parse, which turns the bound texts into comparable values
' that are parsed once and then cached. Verify checks a value against both cached bounds, and
' _Match compares values as Double.
Imports System.Xml.Serialization

Namespace Definition

    Public MustInherit Class DefinitionNumeric(Of T)
        Inherits DefinitionField(Of T)

        Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Sub New(DataType As Enumerations.FrameworkDataTypes)
            MyBase.New(DataType)
        End Sub


        ''' <summary>
        ''' Must return a value that field values can be compared with. A Nothing result would leave
        ''' the bound uncached, so it would be reparsed on each read.
        ''' </summary>
        Protected MustOverride Function Parse(StringValue As String) As IComparable

        ''' <summary>
        ''' The bound is text that is read through Parse. The default keyword leaves the range open
        ''' in subclasses that map it, as the integer field does.
        ''' </summary>
        <XmlAttribute("Max")>
        Public Property MaxValue As String = "max"

        <XmlAttribute("Min")>
        Public Property MinValue As String = "min"


#Region "min / max"
        <XmlIgnore>
        Public ReadOnly Property NumericMinValue As IComparable
            Get
                ' The bound is parsed on first read and then kept, so changing MinValue afterwards
                ' does not change the bound.
                If _NumericMinValue Is Nothing Then
                    _NumericMinValue = Parse(MinValue)
                End If

                Return _NumericMinValue
            End Get
        End Property
        Private _NumericMinValue As IComparable

        <XmlIgnore>
        Public ReadOnly Property NumericMaxValue As IComparable
            Get
                If _NumericMaxValue Is Nothing Then
                    _NumericMaxValue = Parse(MaxValue)
                End If

                Return _NumericMaxValue
            End Get
        End Property
        Private _NumericMaxValue As IComparable

#End Region


        Protected Overrides Function _GetIsNumeric() As Boolean
            ' A field with any choice entries reports itself as not numeric.
            If Choices Is Nothing OrElse Choices.Entries Is Nothing OrElse Choices.Entries.Count = 0 Then
                Return True
            End If

            Return False
        End Function


        Protected Overrides Function Verify(Value As IComparable) As Boolean

            Try
                ' The range check is inclusive: with Min "1" and Max "10", 10 passes and 11 fails.
                ' A value that the bound cannot compare with throws, which yields False.
                Return NumericMinValue.CompareTo(Value) <= 0 AndAlso NumericMaxValue.CompareTo(Value) >= 0

            Catch ex As Exception
                Return False
            End Try
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As Syrenia.Expressions.MatchTypes, matchOptions As Syrenia.Expressions.MatchOptions) As Boolean
            Dim d As Double

            ' A value whose text does not parse as a Double never matches.
            If Not Double.TryParse(objectValue.ToString, d) Then
                Return False
            End If

            Try

                ' EqualsAny expands withValue into a list of doubles and checks that the value is one
                ' of them.
                If matchType = Syrenia.Expressions.MatchTypes.EqualsAny Then
                    Return Syrenia.Expressions.MatchBase.ExplodeToDouble(withValue, matchOptions).Contains(d)

                Else
                    Dim withValueDouble As Double

                    ' For every other match type, withValue must be a single number, or there is
                    ' no match.
                    If Not Double.TryParse(withValue.ToString, withValueDouble) Then
                        Return False
                    End If

                    Return Syrenia.Expressions.MatchBase.MatchNumber(d, withValueDouble, matchType, matchOptions)

                End If

            Catch ex As Exception
                log.Warn(ex, "Error Matching")
                Return False
            End Try
        End Function

    End Class

End Namespace
