' Filter with a preloading flag that exposes its condition two ways: as the text of the Where
' expression and as the resolved value of FilterExpression.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    Public Class Watcher
        Inherits Filter

        <XmlAttribute>
        Public Property IsPreloading As Boolean = False

        Public ReadOnly Property SQLString As String
            Get
                Return Where.Expression.ToString
            End Get
        End Property

        Public ReadOnly Property FleeFilter As String
            Get
                ' Returns "" when FilterExpression is not set; otherwise returns the value it
                ' resolves to.
                Return ValueBehavior.ResolveValue(FilterExpression)
            End Get
        End Property

        Public Property FilterExpression As ValueBehavior

    End Class
End Namespace
