' Defines the date/time field type. DateFlags picks one of three modes (date only, time only, or
' both) through DateOrTime, and Compare, _FormatValue, DefaultEditorType and the Formatter
' fallback all read that mode. Values are parsed from JSON tokens and from filter text with
' DateTime.Parse and TryParse. Compare drives _Match, and a default text of "today" produces the
' current date or moment.
Imports pelnevio.Common.Interfaces
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization

Namespace Definition
    <XmlRoot("Field"), XmlType("DateTime")>
    Public Class DefinitionDateTime
        Inherits DefinitionField(Of DateTime)
        Implements ITimeFlags
        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        ''' <summary>
        ''' Nothing here means no formatter was set, and the Formatter getter then supplies a
        ''' default that depends on the mode.
        ''' </summary>
        Private _Formatter As InOutFormatter

        Public Overrides Function _GetFieldTypeName() As String
            Return "DateTime"
        End Function

        Public Overrides ReadOnly Property DotNetType As Type
            Get
                Return GetType(DateTime)
            End Get
        End Property

        ''' <summary>
        ''' Parsing uses the current culture. On failure the text is logged and Nothing is returned
        ''' instead of throwing.
        ''' </summary>
        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Try
                Return DateTime.Parse(token.ToString)
            Catch ex As Exception
                log.Warn(ex, "While getting Date from {0}", Function() New Object() {token.ToString})
                Return Nothing
            End Try
        End Function

        Public Sub New()
            MyBase.New(FrameworkDataTypes.DateType)
        End Sub

        ''' <summary>
        ''' Empty values sort before non-empty ones. Two DateTimes compare only on the part the mode
        ''' keeps. For example, in time-only mode 09:00 and 17:00 on different days give a negative
        ''' result, because only TimeOfDay is compared. A non-empty pair that is not two DateTimes
        ''' is logged and treated as equal.
        ''' </summary>
        Public Overrides Function Compare(x As Object, y As Object) As Integer
            If StringHelper.IsNullOrEmpty(x) Then
                If StringHelper.IsNullOrEmpty(y) Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                If StringHelper.IsNullOrEmpty(y) Then
                    Return 1
                Else
                    If TypeOf (x) Is DateTime AndAlso TypeOf (y) Is DateTime Then
                        Dim x1 As DateTime = CType(x, DateTime)
                        Dim y1 As DateTime = CType(y, DateTime)
                        Select Case DateOrTime()
                            Case DateOrTimes.Both
                                Return DateTime.Compare(x1, y1)
                            Case DateOrTimes.DateOnly
                                Return DateTime.Compare(x1.Date, y1.Date)
                            Case DateOrTimes.TimeOnly
                                Return TimeSpan.Compare(x1.TimeOfDay, y1.TimeOfDay)
                            Case Else
                                Return 0
                        End Select
                    End If
                    log.Warn("At least one value is not of type date")
                    Return 0
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns the flag enum's name text rather than its numeric value.
        ''' </summary>
        Public Overrides Function _GetFlagsJson() As String
            Return DateFlags.ToString()
        End Function

        ''' <summary>
        ''' Unlike _FormatValue, which returns a marker text on bad input, this throws
        ''' ArgumentException for anything that is not a DateTime.
        ''' </summary>
        Public Overrides Function SerializeToString(value As Object) As String
            If TypeOf (value) Is DateTime Then
                Return CType(value, DateTime).ToString()
            Else
                Throw New ArgumentException("The value provided is not of type Date")
            End If
        End Function


        Public Overrides Function GetDemoValue() As Object
            Dim d As DateTime
            ' Returns the example value only when Demo exists and GetExampleValue reports success.
            ' In every other case the result is Nothing.
            If Demo IsNot Nothing AndAlso Demo.GetExampleValue(d) Then
                Return d
            End If

            Return Nothing
        End Function

        Private Enum DateOrTimes
            DateOnly
            TimeOnly
            Both
        End Enum

        ''' <summary>
        ''' TimeOnly is checked first, so a field with both TimeOnly and DateOnly set behaves as
        ''' time-only. With neither flag set it behaves as date and time.
        ''' </summary>
        Private Function DateOrTime() As DateOrTimes
            If EnumHelperLong.Contains(DateFlags, DateFieldFlags.TimeOnly) Then Return DateOrTimes.TimeOnly
            If EnumHelperLong.Contains(DateFlags, DateFieldFlags.DateOnly) Then Return DateOrTimes.DateOnly
            Return DateOrTimes.Both
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Try
                Dim d As DateTime = CType(value, DateTime)
                ' Because the Formatter getter falls back to a per-mode default, the short-string
                ' branches below run only if that default is itself Nothing.
                If Formatter IsNot Nothing Then Return d.ToString(Formatter.Format)
                Select Case DateOrTime()
                    Case DateOrTimes.DateOnly
                        Return d.ToShortDateString()
                    Case DateOrTimes.TimeOnly
                        Return d.ToShortTimeString()
                    Case Else
                        Return d.ToShortDateString() & " " & d.ToShortTimeString()
                End Select
            Catch ex As Exception
                log.Warn("Error formatting DateTime")
                ' Any cast or format failure, including a value that is not a DateTime, produces
                ' this fixed marker text instead of an exception.
                Return "#Fehler beim Formatieren"
            End Try
        End Function
        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Dim d As DateTime
            ' A filter text that cannot be parsed matches nothing, whatever the match type. The
            ' stored value is compared first, so MoreThan means the stored value is later than the
            ' filter.
            If DateTime.TryParse(withValue, d) Then
                ' BeforeDate and AfterDate include equality, unlike LessThan and MoreThan. For
                ' example, in date-only mode a stored value later on the same day as the filter
                ' gives i = 0, so Equals, BeforeDate and AfterDate match. Match types not listed
                ' here fall through to False.
                Dim i = Compare(objectValue, d)
                Select Case matchType
                    Case MatchTypes.Equals
                        Return i = 0
                    Case MatchTypes.MoreThan
                        Return i > 0
                    Case MatchTypes.LessThan
                        Return i < 0
                    Case MatchTypes.BeforeDate
                        Return i <= 0
                    Case MatchTypes.AfterDate
                        Return i >= 0
                End Select
            End If
            Return False
        End Function

        Public Overrides ReadOnly Property DefaultValue As Object
            Get
                ' Only the word "today" is recognized, without regard to case. Any other default
                ' text yields Nothing.
                If Not StringHelper.IsNullOrEmpty(DefinitionDefault) Then
                    If DefinitionDefault.ToLower() = "today" Then
                        ' This tests the DateOnly flag directly, not DateOrTime. A field with both
                        ' flags set is therefore time-only elsewhere but still gets midnight of
                        ' today here.
                        Return If(DateFlags.HasFlag(DateFieldFlags.DateOnly), DateTime.Now.Date(), DateTime.Now())
                    End If
                End If
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
            Get
                Select Case DateOrTime()
                    Case DateOrTimes.DateOnly
                        Return EditorTypes.DatePicker
                    Case DateOrTimes.TimeOnly
                        Return EditorTypes.TimePicker
                    Case DateOrTimes.Both
                        Return EditorTypes.DateAndTimePicker
                End Select
                Return EditorTypes.SingleLineText
            End Get
        End Property
        ''' <summary>
        ''' The setter stores the value exactly as given. Reading it back returns a per-mode default
        ''' until a non-Nothing formatter has been assigned.
        ''' </summary>
        Public Overrides Property Formatter As InOutFormatter
            Get
                If _Formatter Is Nothing Then
                    Select Case DateOrTime()
                        Case DateOrTimes.DateOnly
                            Return InOutFormatter.DateDefault
                        Case DateOrTimes.TimeOnly
                            Return InOutFormatter.TimeDefault
                        Case DateOrTimes.Both
                            Return InOutFormatter.DateTimeDefault
                    End Select
                End If
                Return _Formatter
            End Get
            Set(value As InOutFormatter)
                _Formatter = value
            End Set
        End Property

        Public Property DateFlags As DateFieldFlags = DateFieldFlags.NoFlags Implements ITimeFlags.DateFlags
    End Class

End Namespace
