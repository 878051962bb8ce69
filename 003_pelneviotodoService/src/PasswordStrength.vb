Imports System.Runtime.InteropServices
Imports System.Security

Namespace Global.pelnevio.Common.Utilities

    ''' <summary>
    ''' Password strength scorer that FrameworkUser calls (as Utilities.PasswordStrength):
    ''' SetPassword scores a password, GetPasswordScore gives 0 (very weak) to 100 (very strong),
    ''' GetStrengthDetails the rules behind the score, one row each. The plain text is read only
    ''' while scoring and not kept.
    ''' </summary>
    Public Class PasswordStrength

        ''' <summary>
        ''' Holds 0 until SetPassword has run, then the clamped total of the last password scored.
        ''' </summary>
        Private _Score As Integer
        ''' <summary>
        ''' Starts as an empty table with the four columns, so GetStrengthDetails returns a usable
        ''' table even before any password is scored.
        ''' </summary>
        Private _Details As DataTable = NewDetailsTable()

        Public Sub SetPassword(password As SecureString)
            ' The BSTR is zeroed and freed in the Finally block even when scoring throws.
            Dim ptr = Marshal.SecureStringToBSTR(password)
            Try
                Score(Marshal.PtrToStringBSTR(ptr))
            Finally
                Marshal.ZeroFreeBSTR(ptr)
            End Try
        End Sub

        Public Function GetPasswordScore() As Integer
            Return _Score
        End Function

        Public Function GetStrengthDetails() As DataTable
            Return _Details
        End Function

        Private Shared Function NewDetailsTable() As DataTable
            Dim table As New DataTable("PasswordStrength")
            table.Columns.Add("Regel", GetType(String))
            table.Columns.Add("Art", GetType(String))
            table.Columns.Add("Anzahl", GetType(Integer))
            table.Columns.Add("Punkte", GetType(Integer))
            Return table
        End Function

        Private Sub Score(pw As String)
            ' Rows go into a fresh table and are published only at the end, so a throw while
            ' scoring leaves the previous score and details in place.
            Dim table = NewDetailsTable()
            Dim total = 0
            ' Each rule adds one row, labelled "Abzug" when its points are negative and "Zuschlag"
            ' otherwise, and its points go into the running total.
            Dim add = Sub(rule As String, count As Integer, points As Integer)
                          table.Rows.Add(rule, If(points < 0, "Abzug", "Zuschlag"), count, points)
                          total += points
                      End Sub

            Dim n = pw.Length
            Dim upper = pw.Count(Function(c) Char.IsUpper(c))
            Dim lower = pw.Count(Function(c) Char.IsLower(c))
            Dim digits = pw.Count(Function(c) Char.IsDigit(c))
            ' Anything that is not upper case, lower case or a digit counts as a symbol, including
            ' letters without case.
            Dim symbols = n - upper - lower - digits
            ' Skips the first and last character and counts digits and symbols alike. For example,
            ' "ab1c" has the middle "b1", which gives 1.
            Dim middle = If(n > 2, pw.Substring(1, n - 2).Count(Function(c) Not Char.IsLetter(c)), 0)

            add("Anzahl Zeichen", n, n * 4)
            ' The bonus applies only when upper case is mixed with other characters. For example,
            ' "Abc1" has n=4 and upper=1, which gives (4-1)*2=6.
            add("Großbuchstaben", upper, If(upper > 0 AndAlso upper < n, (n - upper) * 2, 0))
            add("Kleinbuchstaben", lower, If(lower > 0 AndAlso lower < n, (n - lower) * 2, 0))
            add("Ziffern", digits, If(digits > 0 AndAlso digits < n, digits * 4, 0))
            add("Sonderzeichen", symbols, symbols * 6)
            add("Ziffern oder Sonderzeichen in der Mitte", middle, middle * 2)
            Dim kinds = {upper, lower, digits, symbols}.Count(Function(k) k > 0)
            ' Length of 8 or more counts as one more requirement, but the bonus needs both that
            ' length and at least 3 of the 4 character kinds. For example, "Passw0rd!" has n=9 and
            ' kinds=4, so met=5 and the bonus is 10.
            Dim met = kinds + If(n >= 8, 1, 0)
            add("Anforderungen erfüllt", met, If(n >= 8 AndAlso kinds >= 3, met * 2, 0))

            ' For an empty password both conditions hold, so the n>0 guard keeps the points at 0.
            add("Nur Buchstaben", If(upper + lower = n, n, 0), If(n > 0 AndAlso upper + lower = n, -n, 0))
            add("Nur Ziffern", If(digits = n, n, 0), If(n > 0 AndAlso digits = n, -n, 0))
            ' Case is ignored, and every occurrence of a character that appears more than once is
            ' counted. For example, "aAb" gives 2.
            Dim repeated = pw.ToLowerInvariant().GroupBy(Function(c) c).Where(Function(g) g.Count() > 1).Sum(Function(g) g.Count())
            add("Wiederholte Zeichen", repeated, -repeated)
            ' Counts adjacent positions where both characters are of the kind. For example, "ABC"
            ' has 2 upper-case pairs, which gives -4.
            Dim pairs = Function(kind As Func(Of Char, Boolean)) Enumerable.Range(1, Math.Max(n - 1, 0)).Count(Function(i) kind(pw(i - 1)) AndAlso kind(pw(i)))
            Dim upperPairs = pairs(Function(c) Char.IsUpper(c))
            Dim lowerPairs = pairs(Function(c) Char.IsLower(c))
            Dim digitPairs = pairs(Function(c) Char.IsDigit(c))
            add("Aufeinanderfolgende Großbuchstaben", upperPairs, -upperPairs * 2)
            add("Aufeinanderfolgende Kleinbuchstaben", lowerPairs, -lowerPairs * 2)
            add("Aufeinanderfolgende Ziffern", digitPairs, -digitPairs * 2)
            ' Counts each window of three characters of one kind whose lower-cased code points
            ' step by the same +1 or -1. For example, "abc" and "cba" each give 1, "abcd" gives 2,
            ' and "aaa" gives 0.
            Dim runs = Function(kind As Func(Of Char, Boolean)) Enumerable.Range(2, Math.Max(n - 2, 0)).Count(
                Function(i) kind(pw(i)) AndAlso kind(pw(i - 1)) AndAlso kind(pw(i - 2)) AndAlso
                    AscW(Char.ToLowerInvariant(pw(i))) - AscW(Char.ToLowerInvariant(pw(i - 1))) = AscW(Char.ToLowerInvariant(pw(i - 1))) - AscW(Char.ToLowerInvariant(pw(i - 2))) AndAlso
                    Math.Abs(AscW(Char.ToLowerInvariant(pw(i))) - AscW(Char.ToLowerInvariant(pw(i - 1)))) = 1)
            Dim letterRuns = runs(Function(c) Char.IsLetter(c))
            Dim digitRuns = runs(Function(c) Char.IsDigit(c))
            add("Buchstabenfolgen (abc)", letterRuns, -letterRuns * 3)
            add("Ziffernfolgen (123)", digitRuns, -digitRuns * 3)

            ' Clamps the total into 0..100. For example, "aaa" scores 12 for length, -3 as only
            ' letters, -3 for repeats and -4 for lower-case pairs, so its total is 2.
            _Score = Math.Max(0, Math.Min(100, total))
            _Details = table
        End Sub
    End Class
End Namespace
