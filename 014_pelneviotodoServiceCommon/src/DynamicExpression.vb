' Turns an expression string into an observable value that is compiled with Flee and evaluated
' against an owner object. The first read of DynExp builds an ExpressionContext and compiles the
' expression, then keeps the compiled form for later reads. The context takes one of two forms:
' the owner is the expression owner, or it is a named variable with type T imported. A compile
' error is logged and recorded in _Failed, so it is never retried. _GetValue evaluates the
' compiled expression on each call, and IsTrue reads the current value as a Boolean.
Imports Flee.PublicTypes
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Public Class DynamicExpression(Of T)
    Inherits ObservableValueBase(Of Object)

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Class TodoExpressionContext
        Public Shared Function From(owner As Object) As ExpressionContext
            Dim r As New ExpressionContext(owner)
            ' Fixed separators make parsing independent of the current culture, so "1.5" is a
            ' decimal and "," only separates function arguments.
            r.ParserOptions.DecimalSeparator = "."c
            r.ParserOptions.FunctionArgumentSeparator = ","c
            Return r
        End Function
        Public Shared Function From(owner As Object, variableName As String) As ExpressionContext
            Dim r As New ExpressionContext()

            ' Importing T lets the expression call T's shared members without qualifying them.
            r.Imports.AddType(GetType(T))
            r.Variables.Add(variableName, owner)

            r.ParserOptions.DecimalSeparator = "."c
            r.ParserOptions.FunctionArgumentSeparator = ","c
            Return r
        End Function
    End Class
    Public Sub New(owner As T, expression As String, Optional fallbackValue As Object = Nothing, Optional ownerVariableName As String = "")
        MyBase.New(False, fallbackValue)
        _FallbackValue = fallbackValue
        _OwnerVariableName = ownerVariableName
        _Owner = owner
        _Expression = expression
    End Sub

    Public ReadOnly Property Expression As String
        Get
            Return _Expression
        End Get
    End Property
    Private ReadOnly _Expression As String

    Public ReadOnly Property Owner As T
        Get
            Return _Owner
        End Get
    End Property
    Private ReadOnly _Owner As T

    Private _Context As ExpressionContext
    Private _FallbackValue As Object
    Private ReadOnly _OwnerVariableName As String
    Public ReadOnly Property DynExp As IDynamicExpression
        Get
            ' Compiles at most once: after a success the cached expression is reused, and after a
            ' failure Nothing is returned on every read.
            If _DynamicExpression Is Nothing AndAlso Not _Failed Then
                Try
                    ' A name such as "item" makes the owner reachable as a variable, so the
                    ' expression is written "item.Done"; otherwise the owner's members are
                    ' referenced directly.
                    If _OwnerVariableName <> "" Then
                        _Context = TodoExpressionContext.From(_Owner, _OwnerVariableName)
                    Else
                        _Context = TodoExpressionContext.From(_Owner)
                    End If
                    _DynamicExpression = _Context.CompileDynamic(Expression)
                Catch ex As Exception
                    log.Error(ex, "Error while compiling expression")
                    _Failed = True
                End Try

            End If
            Return _DynamicExpression
        End Get
    End Property
    Private _DynamicExpression As IDynamicExpression

    Public Function IsTrue() As Boolean
        Try
            ' Any value that cannot be converted, such as the string "abc", makes this return
            ' False instead of throwing.
            Return CBool(Value.Value)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private _Failed As Boolean = False
    Protected Overrides Function _GetValue() As Result(Of Object)
        ' Nothing here means the compile failed, so the result is Empty rather than an exception.
        If DynExp Is Nothing Then
            Return Result(Of Object).Empty
        End If
        ' Exceptions thrown by Evaluate are not caught here and propagate to the caller.
        Return Result(Of Object).FromValue(DynExp.Evaluate)
    End Function

End Class
