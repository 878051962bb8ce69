Imports System.Security
Imports pelnevio.Common.Utilities.DBItemMessages

''' <summary>
''' Round-trips stored documents and exercises FrameworkUser's password handling.
''' </summary>
Public Class StoredDocumentTests

    ''' <summary>
    ''' A generic customer type registered the way EmailTemplate registers itself.
    ''' </summary>
    Public Class Note
        Inherits GenericDBDocumentBase(Of Note.Data)

        ''' <summary>
        ''' The id argument is not used: every Note wraps a new, empty Data.
        ''' </summary>
        Public Sub New(id As String)
            MyBase.New(New Data)
        End Sub

        Public Class Data
            Inherits GenericCustomerObjectBase
            Public Property Text As String

            ''' <summary>
            ''' Returns the same name the shared constructor sets as DefinitionIdentifier.
            ''' </summary>
            Public Overrides Function GetDefinitionName() As String
                Return "Note"
            End Function
        End Class

        Shared Sub New()
            GenericDBDocumentBase(Of Data).DefinitionIdentifier = "Note"
            GenericDBDocumentBase(Of Data).Register(Of Note, Data)(GenericCustomerObjectBase.TypeRegister)
        End Sub
    End Class

    <Fact>
    Public Sub DocumentsLoadBackIntoTheirTypes()
        ProgramStart.Ensure()
        ' TypeAssemblies is shared across tests, so the assembly is added only when it is missing,
        ' and is never added twice.
        If Not InternalDBDocument.TypeAssemblies.Contains(GetType(ProjectHeader).Assembly) Then InternalDBDocument.TypeAssemblies.Add(GetType(ProjectHeader).Assembly)

        Dim note As New Note("Note")
        note.WrappedObject.Text = "Rückruf"
        Dim loadedNote As New Note("Note")
        ' The document written by one instance is loaded into a new one. The test expects Updated
        ' and the copied Text.
        Assert.Equal(IDBItem.ConversionResults.Updated, loadedNote.SetDoc(note.ToDoc()))
        Assert.Equal("Rückruf", loadedNote.WrappedObject.Text)

        ' The version has both a prerelease and a build part, and the expected string
        ' "1.4.2-beta+7" checks that both survive the round trip.
        Dim project As New InternalDBDocument(New ProjectHeader With {.ProjectName = "Dach", .LastVersion = New SemanticVersioning.SemVersion(1, 4, 2, "beta", "7")})
        Dim loadedProject As New InternalDBDocument(New ProjectHeader)
        Assert.Equal(IDBItem.ConversionResults.Updated, loadedProject.SetDoc(project.ToDoc()))
        Assert.Equal("1.4.2-beta+7", DirectCast(loadedProject.WrappedObject, ProjectHeader).LastVersion.ToString())
    End Sub

    ''' <summary>
    ''' Appends the characters one at a time. The SecureString is neither made read-only nor
    ''' disposed.
    ''' </summary>
    Private Shared Function Secure(text As String) As SecureString
        Dim s As New SecureString()
        For Each c In text
            s.AppendChar(c)
        Next
        Return s
    End Function

    <Fact>
    Public Sub PasswordChangesOnlyWithTheRightOldPassword()
        ' The pepper is a new Guid on every run, so the same checker must be used both to set the
        ' password and to match it.
        Dim checker As New EscalatingPasswordChecker(New EscalatingPasswordChecker.Config With {.Peppers = {Guid.NewGuid()}}, New SpicyHashService())
        Dim user As New FrameworkUser With {.UserName = "m", .UserEmail = "m@example.org"}
        user.OverridePassword(Secure("Altes-Kennwort1"), checker)
        Dim results As New List(Of PasswordChangedEventArgs.PasswordChangedResults)
        ' The handler is attached after OverridePassword, so only the results of the two
        ' SetNewPassword calls are recorded, in order. The expected
        ' "OldPasswordWrong,PasswordChanged" shows that the refused attempt raises the event too.
        AddHandler user.PasswordChanged, Sub(s, e) results.Add(e.Result)

        Assert.False(user.SetNewPassword(Secure("falsch"), Secure("Neues-Kennwort2"), checker))
        Assert.True(user.SetNewPassword(Secure("Altes-Kennwort1"), Secure("Neues-Kennwort2"), checker))

        Assert.Equal(PasswordMatchResults.Correct, user.MatchPassword(Secure("Neues-Kennwort2"), checker))
        ' After the change, the old password no longer matches.
        Assert.Equal(PasswordMatchResults.Wrong, user.MatchPassword(Secure("Altes-Kennwort1"), checker))
        Assert.Equal("OldPasswordWrong,PasswordChanged", String.Join(",", results))
    End Sub

    <Fact>
    Public Sub PasswordScoreRanksLongMixedPasswordsHigher()
        Dim user As New FrameworkUser()

        ' Only thresholds are checked: a short password must score under 40, and a long one of
        ' mixed characters at least 60.
        Assert.True(user.PasswordScore(Secure("abc123")) < 40)
        Assert.True(user.PasswordScore(Secure("Ziegel#Dach-2026!x")) >= 60)
        ' ScoreDetails is expected to have been filled by the PasswordScore calls made just
        ' before.
        Assert.True(user.ScoreDetails.Rows.Count > 0)
    End Sub
End Class
