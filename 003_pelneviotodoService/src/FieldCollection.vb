' Holds an XML-serializable list of field descriptions together with a mode value, as a labeled
' behavior. The XML element names on Fields pick the concrete description class on read and write.
' The shared constructor registers the types with the XML helper before the class is first used.
Imports System.Xml
Imports pelnevio.todoService.Behaviors

Public Class FieldCollection
	Inherits LabeledBehaviorBase
	Private Shared ReadOnly log As New Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

	 ''' <summary>
	 ''' A shared constructor runs once before the first use of FieldCollection, so the registration
	 ''' is not repeated for each instance.
	 ''' </summary>
	 Shared Sub New()
		Common.Utilities.XMLHelper.Register(Of FieldCollection)(
		    New Type() {GetType(FieldCollection),
			    GetType(FieldDefinitions.FieldDescriptionBase)})
	End Sub


    Public Enum FieldModes As Byte
        Add = 0
        Subtract
        Exclusive
    End Enum

    ''' <summary>
    ''' Starts as Add, so a collection read from XML without a FieldMode attribute keeps Add.
    ''' </summary>
    Private _FieldMode As FieldModes = FieldModes.Add

    <Xml.Serialization.XmlAttribute()>
    Public Property FieldMode() As FieldModes
        Get
            Return _FieldMode
        End Get
        Set(ByVal value As FieldModes)
            _FieldMode = value
        End Set
    End Property

    Private _Fields As BehaviorCollection(Of FieldDefinitions.FieldDescriptionBase)

	''' <summary>
	''' Each element name maps to one concrete class: a &lt;Flee&gt; element becomes a
	''' FunctionFieldDescription, while &lt;Func&gt; becomes a FunctionDescription. "Dyn" and
	''' "Dynamic" likewise map to different classes.
	''' </summary>
	<System.Xml.Serialization.XmlElementAttribute("Field", GetType(FieldDefinitions.FieldDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Dynamic", GetType(FieldDefinitions.DynamicFieldBase)), 
	 System.Xml.Serialization.XmlElementAttribute("JSONInt", GetType(FieldDefinitions.JSONFieldInt)), 
	 System.Xml.Serialization.XmlElementAttribute("JSONBool", GetType(FieldDefinitions.JSONFieldBool)), 
	 System.Xml.Serialization.XmlElementAttribute("JSONText", GetType(FieldDefinitions.JSONFieldText)), 
	 System.Xml.Serialization.XmlElementAttribute("JSONDate", GetType(FieldDefinitions.JSONFieldDate)), 
	 System.Xml.Serialization.XmlElementAttribute("JSONFloat", GetType(FieldDefinitions.JSONFieldDouble)), 
	 System.Xml.Serialization.XmlElementAttribute("ID", GetType(FieldDefinitions.IDDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Definition", GetType(FieldDefinitions.DefinitionLabelDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("DisplayName", GetType(FieldDefinitions.DisplayNameDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Creator", GetType(FieldDefinitions.CreatorDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Created", GetType(FieldDefinitions.CreatedDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Func", GetType(FieldDefinitions.FunctionDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("SubField", GetType(FieldDefinitions.SubFieldDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("BackRef", GetType(FieldDefinitions.BackReferenceDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Dyn", GetType(FieldDefinitions.DynamicFieldDescription)), 
	 System.Xml.Serialization.XmlElementAttribute("Flee", GetType(FieldDefinitions.FunctionFieldDescription))>
    Public Property Fields As BehaviorCollection(Of FieldDefinitions.FieldDescriptionBase)
		Get
			' Created on first read, so the getter never returns Nothing, even after the setter
			' was given Nothing.
			If _Fields Is Nothing Then
				_Fields = New BehaviorCollection(Of FieldDefinitions.FieldDescriptionBase)
			End If
			Return _Fields
		End Get
		Set
			_Fields = Value
		End Set
	End Property
End Class
