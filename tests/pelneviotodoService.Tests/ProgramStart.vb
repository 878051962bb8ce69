Imports pelnevio.todoService.ServiceModel

''' <summary>
''' What the program's start does before definitions and records are used: TodoServiceLocator's
''' start runs XMLHelper.Init and hands its SyreniaPathService to DefinitionBase.Init,
''' ServiceModelBase.PathHelper and 016's DataModel.ModelBase.PathHelper.
''' </summary>
Public Module ProgramStart
    Public Sub Ensure()
        Dim paths = pelnevio.todoService.Common.TodoServiceLocator.PathHelper
    End Sub
End Module

''' <summary>
''' Serves the project definition and, for "res://collection?key" sources, the entry of a resource
''' collection, as the program's resource provider does.
''' </summary>
Public Class SampleResources
    Implements IResourceProvider

    ''' <summary>
    ''' The one definition collection this provider serves. It is set once in the constructor and
    ''' returned on every RootDefinition call.
    ''' </summary>
    Private ReadOnly _Root As DefinitionCollection

    ''' <summary>
    ''' Load passes in the collection it is loading and then sets that provider as the collection's
    ''' Loader, so the collection and its provider refer to each other.
    ''' </summary>
    Public Sub New(root As DefinitionCollection)
        _Root = root
    End Sub

    ''' <summary>
    ''' Always True, because the collection is given at construction and nothing is loaded later.
    ''' </summary>
    Public ReadOnly Property DefinitionReady As Boolean = True Implements IResourceProvider.DefinitionReady

    ''' <summary>
    ''' useStaged is ignored, so staged and live requests return the same collection.
    ''' </summary>
    Public Function RootDefinition(useStaged As Boolean) As DefinitionCollection Implements IResourceProvider.RootDefinition
        Return _Root
    End Function

    Public Function GetResourceAsync(definitionWithSource As ResourceBase) As Task(Of ResourceBase) Implements IResourceProvider.GetResourceAsync
        Dim key = New Uri(definitionWithSource.Source).Query.Substring(1)
        ' SharedXml is deserialized again on every call, so each returned resource comes from a
        ' new ResourceCollection. The result is wrapped in an already completed task, and nothing
        ' runs asynchronously.
        Return Task.FromResult(XMLHelper.DeserializeFromString(Of ResourceCollection)(SharedXml).GetResource(key))
    End Function

    Public Const SharedXml As String = "<?xml version=""1.0""?>
<ResourceCollection xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">
  <ChoiceList ID=""states""><Choice Val=""1"" Text=""offen"" /><Choice Val=""2"" Text=""in Arbeit"" /><Choice Val=""3"" Text=""erledigt"" /></ChoiceList>
  <Object ID=""contact"" Label=""Kontakt"">
    <Field xsi:type=""Text"" ID=""name"" Label=""Name"" />
    <Field xsi:type=""Text"" ID=""phone"" Label=""Telefon"" />
    <Field xsi:type=""Text"" ID=""fax"" Label=""Fax"" />
  </Object>
</ResourceCollection>"

    ''' <summary>
    ''' "task" is based on the abstract "tracked" and has one field of each type the tests use, plus
    ''' a content group and a sub object. "contact" takes its source from the shared resources,
    ''' redefines phone and lists a Removes entry for fax.
    ''' </summary>
    Public Const MainXml As String = "<?xml version=""1.0""?>
<Definitions xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" ID=""main"">
  <Abstract ID=""tracked"">
    <Field xsi:type=""DateTime"" ID=""created"" Label=""Angelegt""><DateFlags>DateOnly</DateFlags></Field>
  </Abstract>
  <Object ID=""task"" Label=""Aufgabe"" BasedOn=""tracked"" Flags=""RegisterFrameworkUser"">
    <Field xsi:type=""Text"" ID=""title"" Label=""Titel"" Flags=""Required"" />
    <Field xsi:type=""Int"" ID=""status"" Label=""Status""><ChoiceList Source=""res://shared?states"" /></Field>
    <Field xsi:type=""Int"" ID=""hours"" Label=""Stunden"" />
    <Field xsi:type=""Float"" ID=""cost"" Label=""Kosten"" />
    <Field xsi:type=""DateTime"" ID=""due"" Label=""Fällig""><DateFlags>DateOnly</DateFlags></Field>
    <Field xsi:type=""MultiInt"" ID=""material"" Label=""Material"">
      <ChoiceList><Choice Val=""1"" Text=""Blech"" /><Choice Val=""2"" Text=""Ziegel"" /><Choice Val=""3"" Text=""Schiefer"" /></ChoiceList>
    </Field>
    <Field xsi:type=""MultiIntWeighted"" ID=""effort"" Label=""Aufwand"">
      <ChoiceList><Choice Val=""1"" Text=""Blech"" /><Choice Val=""2"" Text=""Ziegel"" /></ChoiceList>
      <WeightList><Choice Val=""50"" Text=""halb"" /><Choice Val=""100"" Text=""ganz"" /></WeightList>
    </Field>
    <Field xsi:type=""TimeSpan"" ID=""duration"" Label=""Dauer"" />
    <Field xsi:type=""IntDateRange"" ID=""period"" Label=""Zeitraum"" />
    <Field xsi:type=""Reference"" ID=""owner"" Label=""Zuständig"" Mode=""MultiPick"" />
    <Field xsi:type=""Coordinate"" ID=""site"" Label=""Ort"" />
    <ContentGroup ID=""details"" Label=""Details"">
      <Field xsi:type=""Text"" ID=""note"" Label=""Notiz"" />
    </ContentGroup>
    <SubObject ID=""items"" Label=""Positionen"">
      <Field xsi:type=""Int"" ID=""qty"" Label=""Menge"" />
    </SubObject>
  </Object>
  <Object ID=""contact"" Source=""res://shared?contact"" Label=""Kontakt (lokal)"">
    <Field xsi:type=""Text"" ID=""phone"" Label=""Telefon (lokal)"" />
    <Removes ID=""fax"" />
  </Object>
</Definitions>"

    ''' <summary>
    ''' Guards the check-and-set of _Loaded, so two callers arriving at once cannot both start a
    ''' load.
    ''' </summary>
    Private Shared ReadOnly LoadLock As New Object
    ''' <summary>
    ''' Holds the task of the first load, so every test in the process shares one prepared
    ''' collection.
    ''' </summary>
    Private Shared _Loaded As Task(Of DefinitionCollection)

    ''' <summary>
    ''' The definition read, resolved and prepared as the program's resource provider does it.
    ''' </summary>
    Public Shared Function LoadAsync() As Task(Of DefinitionCollection)
        ' Runs before the lock and before Deserialize, so the locator's start has happened before
        ' any definition exists.
        ProgramStart.Ensure()
        SyncLock LoadLock
            ' The task is cached, not its result, so a caller arriving while the first load is
            ' still running awaits that same load. A load that fails stays cached as a faulted
            ' task and is handed to every later caller.
            If _Loaded Is Nothing Then _Loaded = Load()
            Return _Loaded
        End SyncLock
    End Function

    Private Shared Async Function Load() As Task(Of DefinitionCollection)
        Dim root = DefinitionBase.Deserialize(Of DefinitionCollection)(MainXml)
        ' The loader is attached before Initialize is awaited, so it is in place for the sources
        ' MainXml names.
        root.Loader = New SampleResources(root)
        Await root.Initialize()
        ' Prepare is called only after Initialize has finished.
        root.Prepare()
        Return root
    End Function
End Class
