' Supplies the common base for definition resources. AnyResourceBase carries groups, icons and a
' color normalized to eight-digit ARGB; ResourceBase adds identity, labels and import. Import asks
' a resource provider for the resource named by Source, then Inherit copies the locally set values
' onto the loaded resource, which takes this entry's place.
Imports System.Threading.Tasks
Imports System.Xml.Serialization
Imports pelnevio.Common.Logging

Namespace Definition
''' <summary>
''' Any resource used in definitions derives from ResourceBase
''' </summary>
Public MustInherit Class AnyResourceBase
    Implements pelnevio.Common.Utilities.IGroupMember

    Public Property GroupsList As String = "" Implements pelnevio.Common.Utilities.IGroupMember.GroupsList

    <Xml.Serialization.XmlAttribute>
    Public Property MDI_Icon As String

    <Xml.Serialization.XmlAttribute>
    Public Property MDI_IconOverlay As String

    <Xml.Serialization.XmlAttribute>
    Public Property Color As String
        Get
            ' In VB a Nothing string equals "", so both unset cases give opaque white. A
            ' seven-character "#RRGGBB" such as "#336699" gains full alpha as "#FF336699"; any
            ' other form is returned as is.
            If _Color = "" Then
                Return "#FFFFFFFF"
            ElseIf _Color.Length = 7 AndAlso _Color(0) = "#" Then
                Return $"#FF{_Color.Substring(1)}"
            Else
                Return _Color
            End If
        End Get
        Set(value As String)
            _Color = value
        End Set
    End Property

    Protected _Color As String = ""

End Class

Public MustInherit Class ResourceBase
    Inherits pelnevio.todoService.Definition.AnyResourceBase

    <Xml.Serialization.XmlAttribute>
    Public Property Source As String

    <Xml.Serialization.XmlIgnore()>
    Public Overridable Property OriginProjectID As String

    <Xml.Serialization.XmlAttribute()>
    Public Overridable Property ID As String
        Get
            ' The first read assigns a new GUID and keeps it, so an unset ID stays stable across
            ' later reads.
            If _ID = "" Then _ID = Guid.NewGuid.ToString()
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property

    Private _ID As String

    <Xml.Serialization.XmlAttribute()>
    Public Property BasedOn As String

    <Xml.Serialization.XmlIgnore>
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    <Xml.Serialization.XmlAttribute>
    Public Property Label As String
        Get
            ' Without an explicit label the ID is shown, and reading it may generate that ID.
            If _Label = "" Then Return ID
            Return _Label
        End Get
        Set(value As String)
            _Label = value
        End Set
    End Property

    Private _Label As String = ""

    Public Overridable Sub Inherit(ImportedResource As ResourceBase)
        With ImportedResource
            ' Checks the backing fields rather than ID and Label, because unset values would
            ' otherwise produce a GUID or fall back to the ID and overwrite the imported
            ' resource's own values.
            If _ID <> "" Then .ID = _ID
            If _Label <> "" Then .Label = _Label
            If Me.MDI_Icon <> "" Then .MDI_Icon = Me.MDI_Icon
            If _Color <> "" Then .Color = _Color
            If Me.BasedOn <> "" Then .BasedOn = Me.BasedOn
        End With
    End Sub

    Private _ResourceReference As ResourceReference

    <Xml.Serialization.XmlIgnore>
    Public ReadOnly Property ResourceReference As ResourceReference
        Get

            ' Built once from Source, OriginProjectID and the runtime type; later changes to those
            ' properties do not update the cached reference.
            If _ResourceReference Is Nothing Then
                _ResourceReference = New ResourceReference With {
                        .UrlAsInDefinition = Me.Source,
                        .ProjectID = Me.OriginProjectID,
                        .ExpectedType = Me.GetType()
                    }
            End If
            Return _ResourceReference
        End Get
    End Property

    <Xml.Serialization.XmlAttribute>
    Public Property Category As String


    Public Async Function Import(loader As IResourceProvider) As Task(Of ResourceBase)
        ' The result is the returned resource, not this one; a Nothing result raises a definition
        ' error that names the Source.
        Dim result = Await loader.GetResourceAsync(Me)
        If result Is Nothing Then
            Throw New DefinitionException(String.Format("Import directive has returned Nothing for Source {0}", Me.Source))
        Else
            'inherit settings and properties from this resource
            Me.Inherit(result)
            Return result
        End If
    End Function
End Class
End Namespace
