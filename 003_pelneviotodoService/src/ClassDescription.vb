''' <summary>
''' Keeps one shared registry of display metadata (short ID, icon, display name), keyed by a type's
''' full name. Register creates an entry and GetDescription reads it back, and Unknown serves as an
''' entry with no source type.
''' </summary>
Public Class ClassDescription

    Private Shared _Classes As New Dictionary(Of String, ClassDescription)

    Public Shared ReadOnly Property Classes As Dictionary(Of String, ClassDescription)
        Get
            Return _Classes
        End Get
    End Property

    Public Shared Function GetDescription(Of T)() As ClassDescription
        ' Throws KeyNotFoundException if T was never registered.
        Return Classes(GetType(T).FullName)
    End Function

    Public Shared Function Register(Of T)(shortID As String, iconName As String, displayName As String) As ClassDescription
        Dim newClass As New ClassDescription(shortID, iconName, displayName, GetType(T))
        ' Registering the same type again replaces its earlier entry.
        Classes(GetType(T).FullName) = newClass
        Return newClass
    End Function

    Private Sub New(shortID As String, iconName As String, displayName As String, sourceType As Type)
        Me.ShortID = shortID
        Me.IconName = iconName
        Me.DisplayName = displayName
        Me.SourceType = sourceType
    End Sub

    Private Shared _Unknown As ClassDescription
    Public Shared ReadOnly Property Unknown As ClassDescription
        Get
            If _Unknown Is Nothing Then
                ' Created on first access; its SourceType is Nothing.
                _Unknown = New ClassDescription("unknown", "help-rhombus", "Unbekannt", Nothing)
            End If
            Return _Unknown
        End Get
    End Property

    Public Property SourceType As Type
    Public Property ShortID As String
    Public Property IconName As String
    Public Property DisplayName As String

    Public Overrides Function ToString() As String
        Return ShortID
    End Function

End Class
