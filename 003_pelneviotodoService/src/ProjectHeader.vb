' Describes a project: its order number, name, data collection name, last version and default Bcc
' address. The optional model assembly is loaded by name when first read. Validity and the display
' text both use the project name and the order number.
Imports pelnevio.Common.Logging
<Serializable()>
Public Class ProjectHeader
    Inherits InternalObjectBase

    Public Property OrderNumber As String
        Get
            Return _OrderNumber
        End Get
        Set(value As String)
            _OrderNumber = value
        End Set
    End Property
    Private _OrderNumber As String
    Public Property ProjectName As String
        Get
            Return _ProjectName
        End Get
        Set(value As String)
            _ProjectName = value
        End Set
    End Property
    Private _ProjectName As String

    Public Property DataCollectionName As String
        Get
            Return _DataCollectionName
        End Get
        Set(value As String)
            _DataCollectionName = value
        End Set
    End Property
    Private _DataCollectionName As String

    ''' <summary>
    ''' Starts at 0.0.0 with empty prerelease and build parts, so a new header is never without a
    ''' version.
    ''' </summary>
    Public Property LastVersion As SemanticVersioning.SemVersion = New SemanticVersioning.SemVersion(0, 0, 0, "", "")
    Public Property DefaultBccEmail As String
        Get
            Return _DefaultBccEmail
        End Get
        Set(value As String)
            _DefaultBccEmail = value
        End Set
    End Property
    Private _DefaultBccEmail As String

    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            ' Both the name and the order number are needed. Nothing counts as empty, the same as
            ' "".
            Return (ProjectName <> "") AndAlso (OrderNumber <> "")
        End Get
    End Property
    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    Private Shared _ClassDescriptionProperties As ClassDescription = ClassDescription.Register(Of ProjectHeader)("project", "cog-box", "Projekt")
    Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
    Public Property AssemblyName As String
        Get
            Return _AssemblyName
        End Get
        Set(value As String)
            _AssemblyName = value
        End Set
    End Property

    Private _AssemblyName As String
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property ModelAssembly As System.Reflection.Assembly
        Get
            ' A load is tried only while nothing is loaded and a name is set. A failed load is
            ' logged as a warning and returns Nothing. The field stays Nothing after a failure, so
            ' every later read tries the load again.
            If _ModelAssembly Is Nothing AndAlso AssemblyName <> "" Then
                Try
                    _ModelAssembly = System.Reflection.Assembly.Load(AssemblyName)
                    log.Info("Successfully loaded Assembly {0}:{1}", Function() New Object() {AssemblyName, _ModelAssembly.FullName})
                Catch ex As Exception
                    log.Warn(ex, "Could not Load Assembly {0}", Function() New Object() {AssemblyName})
                End Try
            End If
            Return _ModelAssembly
        End Get
    End Property
    Private _ModelAssembly As System.Reflection.Assembly
    Public Overrides Function _GetDisplayName() As String
        ' A project "Demo" with order "42" shows as "Demo (42)".
        Return ProjectName & " (" & OrderNumber & ")"
    End Function
End Class
