' Defines the XML-serializable prompts that can be attached to a command. Each prompt holds a
' message, yes/no/cancel button texts, the continue action chosen for each answer, a blocking flag
' and a timeout. The abstract base stores the timeslot the prompt belongs to, and only its
' constructor sets it. Each subclass in CommandInteractions just passes its own timeslot, so the
' XML element name mapped in DefinitionCommand decides when a prompt applies. The default button
' texts are German.
Imports System.Xml.Serialization
Namespace Definition
Public MustInherit Class CommandInteractionBase
    Enum Timeslots
        BeforeImmediate
        AfterImmediate
        AfterRegret
        AfterFinalize
        AfterCancel

    End Enum
    Enum ContinueActions
        Undefined
        Cancel
        Immediate
        Regret
        Finalize
    End Enum
    Enum InteractionResults
        Undefined
        Yes
        No
        Cancel
        Timeout
    End Enum

    ''' <summary>
    ''' Set once by the constructor; no member shown here exposes or serializes it, so it comes only
    ''' from the subclass that was instantiated.
    ''' </summary>
    Private _Timeslot As Timeslots

    Protected Sub New(Timeslot As Timeslots)
        _Timeslot = Timeslot


    End Sub

    <XmlText> Public Property Message As String
    <XmlAttribute> Public Property YesText As String = "Ja"
    ''' <summary>
    ''' Undefined is the default for every answer, so an answer attribute that is left out maps to
    ''' no continue action.
    ''' </summary>
    <XmlAttribute> Public Property OnYes As ContinueActions = ContinueActions.Undefined
    <XmlAttribute> Public Property NoText As String = "Nein"
    <XmlAttribute> Public Property OnNo As ContinueActions = ContinueActions.Undefined
    <XmlAttribute> Public Property CancelText As String = "Abbrechen"
    <XmlAttribute> Public Property OnCancel As ContinueActions = ContinueActions.Undefined
    <XmlAttribute> Public Property IsBlocking As Boolean = False
    ''' <summary>
    ''' The default is -1 whenever the Timeout attribute is absent from the XML.
    ''' </summary>
    <XmlAttribute> Public Property Timeout As Integer = -1
End Class


Namespace CommandInteractions
''' <summary>
''' Maps to BeforeImmediate, although the class name does not mirror the timeslot name as the other
''' subclasses do.
''' </summary>
Public Class Before
    Inherits CommandInteractionBase
    Public Sub New()
        MyBase.New(CommandInteractionBase.Timeslots.BeforeImmediate)
    End Sub


End Class
Public Class AfterImmediate
    Inherits CommandInteractionBase
    Public Sub New()
        MyBase.New(CommandInteractionBase.Timeslots.AfterImmediate)
    End Sub


End Class
Public Class AfterRegret
    Inherits CommandInteractionBase
    Public Sub New()
        MyBase.New(CommandInteractionBase.Timeslots.AfterRegret)
    End Sub

End Class
Public Class AfterCancel
    Inherits CommandInteractionBase
    Public Sub New()
        MyBase.New(CommandInteractionBase.Timeslots.AfterCancel)
    End Sub
End Class
Public Class AfterFinalize
    Inherits CommandInteractionBase
    Public Sub New()
        MyBase.New(CommandInteractionBase.Timeslots.AfterFinalize)
    End Sub

End Class
End Namespace
End Namespace
