' Holds a mixed list of resources read from XML, where each element name such as Field, Object or
' Abstract selects the definition class to create, and lets callers fetch one by ID.
' ResourceReference identifies a resource by project and definition URL.
Imports Newtonsoft.Json
Imports pelnevio.Common.Utilities

Namespace Definition

    <Serializable()>
    <Xml.Serialization.XmlRoot("ResourceCollection")>
    Public Class ResourceCollection
        ''' <summary>
        ''' Registers the collection with XMLHelper alongside ResourceBase and DefinitionBase when
        ''' the class is first used.
        ''' </summary>
        Shared Sub New()
            XMLHelper.Register(Of ResourceCollection)(New Type() {GetType(ResourceBase), GetType(DefinitionBase)})
        End Sub

        <Xml.Serialization.XmlElement("ChoiceList", GetType(DefinitionChoiceList)),
         Xml.Serialization.XmlElement("Field", GetType(DefinitionFieldBase)),
         Xml.Serialization.XmlElement("Command", GetType(DefinitionCommand)),
         Xml.Serialization.XmlElement("ContentGroup", GetType(DefinitionContentGroup)),
         Xml.Serialization.XmlElement("Object", GetType(DefinitionObject)),
         Xml.Serialization.XmlElement("SubObject", GetType(DefinitionSubObject)),
         Xml.Serialization.XmlElement("Abstract", GetType(DefinitionAbstract)),
         Xml.Serialization.XmlElement("Removes", GetType(DefinitionRemove))
        >
        Public Property Items As List(Of ResourceBase)


        ''' <summary>
        ''' Returns the first item with a matching ID, or Nothing when none matches; Items must not
        ''' be Nothing.
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        Default Public ReadOnly Property GetResource(id As String) As ResourceBase
            Get
                Return Items.Find(Function(i) i.ID = id)
            End Get
        End Property

    End Class

    Public Class ResourceReference
        Public UrlAsInDefinition As String
        Public ProjectID As String
        Public ExpectedType As Type

        ''' <summary>
        ''' Equal when ProjectID and UrlAsInDefinition match; ExpectedType is ignored. Nothing or
        ''' any other type makes the cast or member access throw, which is caught and returns False.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Try
                Dim r As ResourceReference = DirectCast(obj, ResourceReference)
                Return (r.ProjectID = Me.ProjectID AndAlso r.UrlAsInDefinition = Me.UrlAsInDefinition)
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class


End Namespace
