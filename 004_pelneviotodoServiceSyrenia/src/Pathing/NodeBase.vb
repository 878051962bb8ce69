' One step of a parsed path: an identifier with an optional text qualifier and either a single
' count or a from-to range. Each constructor sets at most one of the count and range flags.
' ToString renders the step back as text, and equality compares identifiers only.
Namespace Pathing

    Public Class NodeBase

        Protected _Identifier As String
        Protected _Qualifier As String
        ''' <summary>
        ''' Holds the single count, or the lower bound of a range; Integer arguments are widened to
        ''' Long.
        ''' </summary>
        Protected _Quantifier As Long
        ''' <summary>
        ''' Upper bound, set only by the range constructors and otherwise 0.
        ''' </summary>
        Protected _QuantifierTo As Long

        Public ReadOnly Property Identifier() As String
            Get
                Return _Identifier
            End Get
        End Property

        Public ReadOnly Property Qualifier() As String
            Get
                Return _Qualifier
            End Get
        End Property

        Public ReadOnly Property QuantifierLow() As Long
            Get
                Return _Quantifier
            End Get
        End Property

        Public ReadOnly Property QuantifierHigh() As Long
            Get
                Return _QuantifierTo
            End Get
        End Property

        Private IsQuantified As Boolean = False
        Private IsRanged As Boolean = False

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the identifier, qualifier, both bounds and both flags; the GUID flag keeps its
        ''' default of False.
        ''' </summary>
        Protected Sub New(otherNode As NodeBase)
            _Identifier = otherNode._Identifier
            _Qualifier = otherNode._Qualifier
            _QuantifierTo = otherNode._QuantifierTo
            _Quantifier = otherNode._Quantifier
            IsQuantified = otherNode.IsQuantified
            IsRanged = otherNode.IsRanged
        End Sub

        Public Sub New(identifier As String, qualifier As String, quantifier As Integer)
            _Identifier = identifier
            _Qualifier = qualifier
            _Quantifier = quantifier
            IsQuantified = True
        End Sub

        Public Sub New(identifier As String, qualifier As String, quantifierFrom As Integer, quantifierTo As Integer)
            _Identifier = identifier
            _Qualifier = qualifier
            _Quantifier = quantifierFrom
            _QuantifierTo = quantifierTo
            IsRanged = True
        End Sub

        Private _HasGuidQualifier As Boolean = False

        ''' <summary>
        ''' Sets neither count flag, so ToString prints only the identifier and the qualifier.
        ''' </summary>
        Public Sub New(identifier As String, qualifier As String, isGuid As Boolean)
            _HasGuidQualifier = isGuid
            _Identifier = identifier
            _Qualifier = qualifier
        End Sub

        Public Sub New(identifier As String, quantifier As Integer)
            _Identifier = identifier
            IsQuantified = True
            _Quantifier = quantifier
        End Sub

        Public Sub New(identifier As String, quantifierFrom As Integer, quantifierTo As Integer)
            _Identifier = identifier
            _Quantifier = quantifierFrom
            _QuantifierTo = quantifierTo
            IsRanged = True
        End Sub

        Public Sub New(identifier As String)
            _Identifier = identifier
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Not TypeOf obj Is NodeBase Then Return False

            Return _Equals(obj)
        End Function

        Protected Overridable Function _Equals(otherNode As NodeBase) As Boolean
            ' The qualifier and quantifiers are ignored, so "a{x}#3" equals "a#1".
            Return otherNode.Identifier = Me.Identifier
        End Function

        Public Overrides Function ToString() As String
            ' An empty or Nothing identifier cannot be rendered.
            If _Identifier = "" Then Throw New NullReferenceException("No Identifier given")
            Dim o = _Identifier
            If Not Qualifier = "" Then o &= "{" & Qualifier & "}"

            ' For example, identifier a with qualifier x and count 3 gives "a{x}#3", identifier a
            ' with a range of 1 to 4 gives "a#1-4", and a bare identifier gives "a".
            If IsQuantified Then
                o &= "#" & _Quantifier.ToString
            ElseIf IsRanged Then
                o &= "#" & _Quantifier.ToString & "-" & _QuantifierTo.ToString
            End If

            Return o
        End Function
    End Class
End Namespace
