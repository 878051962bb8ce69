''' <summary>
''' Query source contract plus a fixed-text implementation. StringQuery wraps its stored text in
''' Prefix and Postfix, which are empty unless set, and adds no spacing between them.
''' </summary>
Public Class StringQuery
    Implements IQueryGenerator

    Private _Query As String

    Public Sub New(query As String)
        _Query = query
    End Sub

    Public Property Postfix As String Implements IQueryGenerator.Postfix
    Public Property Prefix As String Implements IQueryGenerator.Prefix

    Public Function GetQuery() As String Implements IQueryGenerator.GetQuery
        Return Prefix & _Query & Postfix
    End Function
End Class

Public Interface IQueryGenerator
    Function GetQuery() As String
    Property Postfix As String
    Property Prefix As String
End Interface
