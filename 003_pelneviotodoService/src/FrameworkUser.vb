' Models a framework account that can be validated, shown by email and name, and given a password.
' The password is never stored as text. A SecureString goes through the checker's Hasher with the
' account's Guid salt, MakeHash wraps that salted hash, and the result is kept in PasswordHash. A
' check recomputes the salted hash and lets the checker compare it with PasswordHash.
' SetNewPassword, MatchPassword and OverridePassword clear the SecureStrings they receive. A
' PasswordStrength helper scores candidate passwords and exposes a detail table.
Imports System.Security
Imports pelnevio.Common.Utilities

Public Class FrameworkUser

    Inherits InternalObjectBase
    Implements IPasswordHandler

    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property
    Private _UserName As String
    Public Property UserEmail As String
        Get
            Return _UserEmail
        End Get
        Set(value As String)
            _UserEmail = value
        End Set
    End Property
    Private _UserEmail As String
    Public Property Roles As String
        Get
            Return _Roles
        End Get
        Set(value As String)
            _Roles = value
        End Set
    End Property
    Private _Roles As String
    ''' <summary>
    ''' The requested role is lowercased before the lookup, so it only matches entries that
    ''' SplitAndTrim returns in lowercase. For example, Roles "admin, editor" with
    ''' CheckRole("Admin") searches for "admin". A Nothing role throws at ToLower.
    ''' </summary>
    Public Function CheckRole(role As String) As Boolean
        Return Roles.SplitAndTrim(",", True).Contains(role.ToLower)
    End Function
    ''' <summary>
    ''' Written as an XML attribute rather than a child element when XML-serialized.
    ''' </summary>
    <Xml.Serialization.XmlAttribute>
    Public Property AccessPoints As String
        Get
            Return _AccessPoints
        End Get
        Set(value As String)
            _AccessPoints = value
        End Set
    End Property
    Private _AccessPoints As String
    <System.ComponentModel.Browsable(False)>
    Public Property PasswordHash As String
        Get
            Return _PasswordHash
        End Get
        Set(value As String)
            _PasswordHash = value
        End Set
    End Property
    Private _PasswordHash As String
    ''' <summary>
    ''' The salt is replaced on every OverridePassword. It must be persisted together with
    ''' PasswordHash, or MatchPassword can no longer rebuild the same salted hash.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Salt As Guid
        Get
            Return _Salt
        End Get
        Set(value As Guid)
            _Salt = value
        End Set
    End Property
    Private _Salt As Guid
    Public Property TwoFactorAuth As TwoFactorAuthProtocols = TwoFactorAuthProtocols.None
    Public Property TwoFactorID As String
        Get
            Return _TwoFactorID
        End Get
        Set(value As String)
            _TwoFactorID = value
        End Set
    End Property
    Private _TwoFactorID As String
    Public Property TwoFactorSecret As String
        Get
            Return _TwoFactorSecret
        End Get
        Set(value As String)
            _TwoFactorSecret = value
        End Set
    End Property
    Private _TwoFactorSecret As String
    ''' <summary>
    ''' The old password is checked before anything changes, and PasswordChanged is raised only
    ''' after the new hash is stored. The Finally block clears both SecureStrings even where they
    ''' were not used, for example the new password when the old one is rejected, or when an
    ''' exception is thrown.
    ''' </summary>
    Public Function SetNewPassword(oldPassword As SecureString, newPassword As SecureString, checker As IPasswordChecker) As Boolean Implements IPasswordHandler.SetNewPassword
        Try
            If MatchPassword(oldPassword, checker) Then
                OverridePassword(newPassword, checker)
                RaiseEvent PasswordChanged(Me, New PasswordChangedEventArgs With {.Result = PasswordChangedEventArgs.PasswordChangedResults.PasswordChanged})
                Return True
            End If
            RaiseEvent PasswordChanged(Me, New PasswordChangedEventArgs With {.Result = PasswordChangedEventArgs.PasswordChangedResults.OldPasswordWrong})
            Return False
        Finally
            oldPassword.Clear()
            newPassword.Clear()
        End Try
    End Function
    Public Function MatchPassword(tryPassword As SecureString, encrypter As IPasswordChecker) As PasswordMatchResults Implements IPasswordHandler.MatchPassword
        Try
            ' The salted hash must be built with the stored Salt. If Salt was changed without
            ' rehashing, even the correct password no longer matches.
            Dim saltedhash As String = encrypter.Hasher.GetHash(tryPassword, Salt)
            Return MatchHash(saltedhash, encrypter)
        Finally
            tryPassword.Clear()
        End Try
    End Function
    Public Function MatchHash(saltedHash As String, encrypter As IPasswordChecker) As PasswordMatchResults Implements IPasswordHandler.MatchHash
        Try
            ' Checker result codes (EscalatingPasswordChecker): -1 no pepper matched, 0 the current
            ' pepper matched, a positive index an older pepper (the hash is outdated). Any other
            ' value counts as a wrong password. Exceptions are wrapped in FrameworkException.
            Dim result As Integer = encrypter.[Match](PasswordHash, saltedHash)
            Select Case result
                Case -1
                    Return PasswordMatchResults.Wrong
                Case 0
                    Return PasswordMatchResults.Correct
                Case Is > 0
                    Return PasswordMatchResults.Outdated
                Case Else
                    Return PasswordMatchResults.Wrong
            End Select
        Catch ex As Exception
            Throw New FrameworkException("Error while matching passwordHash", ex)
        End Try
    End Function
    Public Function OverridePassword(newPassword As SecureString, encrypter As IPasswordChecker) As Guid Implements IPasswordHandler.OverridePassword
        Try
            ' A fresh salt is set before hashing, because GetHash reads it. The same password
            ' therefore gives a different PasswordHash each time. The returned Guid is the salt
            ' just stored.
            Salt = Guid.NewGuid()
            PasswordHash = encrypter.MakeHash(encrypter.Hasher.GetHash(newPassword, Salt))
            Return Salt
        Finally
            newPassword.Clear()
        End Try
    End Function
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            ' In VB, Nothing <> "" is False, so an unset name or email makes the user invalid, the
            ' same as an empty one.
            Return (UserName <> "") AndAlso (UserEmail <> "")
        End Get
    End Property
    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    Private Shared _ClassDescriptionProperties As ClassDescription = ClassDescription.Register(Of FrameworkUser)("frameworkuser", "account", "Framework Benutzer")
    Public Overrides Function _GetDisplayName() As String
        Return $"{UserEmail} ({UserName})"
    End Function
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
    Public Event PasswordChanged As IPasswordHandler.PasswordChangedEventHandler Implements IPasswordHandler.PasswordChanged
    Private ReadOnly Property PWChecker As Utilities.PasswordStrength
        Get
            ' Created on first use and reused, so the score and the details both refer to the
            ' password last passed to PasswordScore.
            If _PWChecker Is Nothing Then
                _PWChecker = New Utilities.PasswordStrength
            End If
            Return _PWChecker
        End Get
    End Property
    Private _PWChecker As Utilities.PasswordStrength

    ''' <summary>
    ''' Berechnet die Scorekarte
    ''' </summary>
    Public ReadOnly Property ScoreDetails As DataTable Implements IPasswordHandler.ScoreDetails
        Get
            ' Recomputed from the helper on every read, not cached.
            Return PWChecker.GetStrengthDetails
        End Get
    End Property
    Private _ScoreDetails As DataTable

    ''' <summary>
    ''' Liefert den PasswordScore ohne die Details zu berechnen
    ''' </summary>
    Public Function PasswordScore(newPassword As SecureString) As Integer Implements IPasswordHandler.PasswordScore
        ' The password must be set before any score or detail is read. Raising ScoreDetails tells
        ' bound views to fetch details for the new password.
        PWChecker.SetPassword(newPassword)
        RaisePropertyChanged("ScoreDetails")
        Return PWChecker.GetPasswordScore
    End Function

End Class
