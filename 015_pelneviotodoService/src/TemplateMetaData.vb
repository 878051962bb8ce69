''' <summary>
''' Settings that describe a render template. By default output is saved to disk, one file is made
''' per subject, and preset changes are allowed. Two nested enums list the after-render actions and
''' the render modes, and each member has a Description attribute as display text.
''' </summary>
Public Class TemplateMetaData

    Public Sub New()
        DefaultProcessing = AfterRenderingActions.SaveToDisk
        DefaultRenderMethod = RenderMethods.OneFilePerSubject
        AllowPresetChanges = True
    End Sub

    Public Property ScribanInit As String
    Public Property DefaultFilename As String
    Public Property ShortName As String
    Public Property Definitions As String
    Public Property Description As String
    Public Property DefaultProcessing As AfterRenderingActions
    Public Property DefaultRenderMethod As RenderMethods
    Public Property AllowPresetChanges As Boolean

    ''' <summary>
    ''' Flag values combine by bits: AttachToRecipientsAndSaveToDisk is 3, that is SaveToDisk 1 plus
    ''' AttachToRecipients 2, and AttachToOriginAndSaveToDisk is 5, that is 1 plus 4.
    ''' </summary>
    <Flags>
    Public Enum AfterRenderingActions As Integer
        <System.ComponentModel.Description("lokal speichern")>
        SaveToDisk = 1
        <System.ComponentModel.Description("an die Empfänger anhängen")>
        AttachToRecipients = 2
        <System.ComponentModel.Description("an das Ursprungs-Objekt anhängen")>
        AttachToOrigin = 4
        <System.ComponentModel.Description("an die Empfänger anhängen und lokal speichern")>
        AttachToRecipientsAndSaveToDisk = 3
        <System.ComponentModel.Description("an das Ursprungs-Objekt anhängen und lokal speichern")>
        AttachToOriginAndSaveToDisk = 5
    End Enum

    ''' <summary>
    ''' Plain sequential values, not flags; OneFilePerSubject is 0 and so is also the enum's default
    ''' value.
    ''' </summary>
    Public Enum RenderMethods As Integer
        <System.ComponentModel.Description("Eine Datei pro Empfänger")>
        OneFilePerSubject = 0
        <System.ComponentModel.Description("Eine Datei: Zusammenführen")>
        MergeFiles = 1
        <System.ComponentModel.Description("Eine Datei: Empfänger als Schleife")>
        SubjectsInSingleFile = 2
    End Enum
End Class
