' Splits dot-separated paths at their first or last dot into a head and a tail. With "a.b.c",
' GetLastNode gives Head "a.b" and Tail "c", and GetFirstNode gives Head "a" and Tail "b.c".
' Neither split method calls Sanitize, so a leading dot yields an empty segment; ".a.b" into
' GetFirstNode gives Head "" and Tail "a.b".
Imports pelnevio.Common.Utilities

Public Class SyreniaPathService : Inherits ServicePathHelperBase
    Protected Overrides Function Sanitize(path As String) As String
        ' Only one leading dot is stripped: "..a" becomes ".a".
        If path Is Nothing OrElse path = "" Then Return ""
        If path(0) = "." Then Return path.Substring(1)
        Return path
    End Function
    Public Sub New()
        MyBase.New()
        ' Set after the base constructor runs; both splits use only its first character.
        MyBase._Separator = "."
    End Sub
    Public Overrides Function GetLastNode(path As String) As HeadAndTail
        ' A path without a dot is all tail here, while GetFirstNode treats it as all head. The
        ' path must not be Nothing, since Contains is called on it.
        If path.Contains(".") = False Then
            Return New HeadAndTail With {
                .Head = "",
                .Tail = path
            }
        End If
        ' Splitting "x.y.z" gives three segments; the last is removed and the remaining two are
        ' joined again, so Head becomes "x.y".
        Dim aList = path.Split(MyBase._Separator(0)).ToList
        Dim tail = aList(aList.Count - 1)
        aList.RemoveAt(aList.Count - 1)
        Dim head = String.Join(MyBase._Separator, aList)
        Return New HeadAndTail With {
            .Head = head,
            .Tail = tail
        }
    End Function
    Public Overrides Function GetFirstNode(path As String) As HeadAndTail
        If path.Contains(".") = False Then
            Return New HeadAndTail With {
                .Head = path,
                .Tail = ""
            }
        End If
        Dim aList = path.Split(MyBase._Separator(0)).ToList
        Dim head = aList(0)
        aList.RemoveAt(0)
        Dim tail = String.Join(MyBase._Separator, aList)
        Return New HeadAndTail With {
            .Head = head,
            .Tail = tail
        }
    End Function

End Class
