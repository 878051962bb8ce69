Imports System.Xml.Serialization
Imports NLog
Imports pelnevio.Common.Logging

Namespace Expressions
''' <summary>
''' A node of a filter tree. It matches a subject in memory (MatchAsync) and formats itself into
''' query text through an IExpressionFormatter (ToString(formatter)).
''' </summary>
Public MustInherit Class ExpressionBase

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' What MatchAsync gives when matching throws: ReturnFalse gives False; Ignore gives True, so a
    ''' faulty filter lets the subject through.
    ''' </summary>
    Public Enum FallbackResults
        ReturnFalse
        Ignore
    End Enum

    ''' <summary>
    ''' Resolves values of expressions whose root names no value provider of its own.
    ''' </summary>
    Public Shared Property DefaultValueProvider As IValueProvider

    ''' <summary>
    ''' The formatter that the parameterless ToString (and so RootExpression.GetQuery) uses.
    ''' </summary>
    Public Shared Property DefaultFormatter As IExpressionFormatter

    Private _Parent As ExpressionBase

    Public Sub SetParent(parent As ExpressionBase)
        _Parent = parent
    End Sub

    ''' <summary>
    ''' The parent's provider, or DefaultValueProvider for an expression without a parent.
    ''' </summary>
    Protected Friend Overridable Function GetValueProvider() As IValueProvider
        If _Parent IsNot Nothing Then Return _Parent.GetValueProvider()
        Return DefaultValueProvider
    End Function

    ''' <summary>
    ''' The parameters held by the value provider, in the order they were added.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property Parameters As List(Of Object)
        Get
            Dim provider = GetValueProvider()
            If provider Is Nothing Then Return New List(Of Object)
            Return provider.GetParameters()
        End Get
    End Property

    Public Async Function MatchAsync(subject As IBoolMatchable, fallback As FallbackResults) As Task(Of Boolean)
        Try
            Return Await _Match(subject)
        Catch ex As Exception
            log.Warn(ex, "Matching failed")
            Return fallback = FallbackResults.Ignore
        End Try
    End Function

    Protected MustOverride Function _Match(subject As IBoolMatchable) As Task(Of Boolean)

    Protected MustOverride Function _Format(formatter As IExpressionFormatter) As String

    Public Overloads Function ToString(formatter As IExpressionFormatter) As String
        Return _Format(formatter)
    End Function

    Public Overrides Function ToString() As String
        If DefaultFormatter Is Nothing Then Throw New InvalidOperationException("No ExpressionBase.DefaultFormatter set")
        Return ToString(DefaultFormatter)
    End Function
End Class

''' <summary>
''' An expression made of sub-expressions. Each read of Items makes this the parent of every item,
''' so that their values resolve through this expression's value provider.
''' </summary>
Public MustInherit Class ExpressionCollectionBase
    Inherits ExpressionBase

    Private _Items As New List(Of ExpressionBase)

    <XmlElement("Conjunction", GetType(Conjunction)),
     XmlElement("Disjunction", GetType(Disjunction)),
     XmlElement("Equals", GetType(MatchFull)),
     XmlElement("StartsWith", GetType(StartsWith)),
     XmlElement("EndsWith", GetType(EndsWith)),
     XmlElement("Contains", GetType(Contains)),
     XmlElement("ContainsAny", GetType(ContainsAny)),
     XmlElement("ContainsAll", GetType(ContainsAll)),
     XmlElement("EqualsAny", GetType(EqualsAny)),
     XmlElement("MoreThan", GetType(MoreThan)),
     XmlElement("LessThan", GetType(LessThan)),
     XmlElement("BeforeDate", GetType(BeforeDate)),
     XmlElement("AfterDate", GetType(AfterDate)),
     XmlElement("NewerThan", GetType(NewerThan)),
     XmlElement("IsEmpty", GetType(IsEmpty)),
     XmlElement("IsValid", GetType(IsValid)),
     XmlElement("IsOwned", GetType(IsOwned)),
     XmlElement("IsLike", GetType(IsLike)),
     XmlElement("Passthrough", GetType(Passthrough)),
     XmlElement("MatchDefinition", GetType(MatchDefinition)),
     XmlElement("MatchDocumentStatus", GetType(MatchDocumentStatus)),
     XmlElement("MatchAlways", GetType(MatchAlways)),
     XmlElement("MatchNever", GetType(MatchNever)),
     XmlElement("IsCreatedByThisUser", GetType(IsCreatedByThisUser)),
     XmlElement("IsCreatedByUser", GetType(IsCreatedByUser))>
    Public Property Items As List(Of ExpressionBase)
        Get
            For Each i In _Items
                If i IsNot Nothing Then i.SetParent(Me)
            Next
            Return _Items
        End Get
        Set(value As List(Of ExpressionBase))
            _Items = value
        End Set
    End Property
End Class

''' <summary>
''' Matches when every item matches (no items: True). Stops at the first item that fails.
''' </summary>
Public Class Conjunction
    Inherits ExpressionCollectionBase

    Protected Overrides Async Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        For Each i In Items
            If Not Await i.MatchAsync(subject, FallbackResults.ReturnFalse) Then Return False
        Next
        Return True
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class

''' <summary>
''' Matches when any item matches (no items: False). Stops at the first item that matches.
''' </summary>
Public Class Disjunction
    Inherits ExpressionCollectionBase

    Protected Overrides Async Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        For Each i In Items
            If Await i.MatchAsync(subject, FallbackResults.ReturnFalse) Then Return True
        Next
        Return False
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class

Public Class MatchAlways
    Inherits ExpressionBase

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class

Public Class MatchNever
    Inherits ExpressionBase

    Protected Overrides Function _Match(subject As IBoolMatchable) As Task(Of Boolean)
        Return Task.FromResult(False)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Return formatter.Format(Me)
    End Function
End Class
End Namespace
