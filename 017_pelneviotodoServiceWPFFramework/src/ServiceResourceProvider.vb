' Loads project definition documents from a service database, inlines their Include elements and
' keeps each loaded source in a cache keyed by origin project and path. Every cached XMLSource
' holds a definition, behavior, XAML template and script fragment. GetRootDefinitionAsync loads
' the "main" definition through OnDiscover, deserializes it and records any failure through
' SetError. After that load, the Merged* properties join the fragments of all cached entries, and
' the XAML and behavior dictionaries are rebuilt from those merged texts. GetResourceAsync and
' include resolution load further sources on demand into the same cache, so later merges also
' contain them.
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows
Imports Backend

Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Extensions
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService
Imports pelnevio.todoService.BackendExtensions
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.WPFWebService
Imports NLog
Imports SemanticVersioning

Public Class ServiceResourceProvider
    Inherits GalaSoft.MvvmLight.ObservableObject
    Implements IResourceProvider
    Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())
    Protected Shared ReadOnly log2 As New LogService(LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Empty means no key yet; the getter creates a GUID on first read and returns that same key
    ''' afterwards.
    ''' </summary>
    Private _UniqueModelKey As String = ""

    Public ReadOnly Property UniqueModelKey As String Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel.UniqueModelKey
        Get
            If _UniqueModelKey = "" Then
                _UniqueModelKey = Guid.NewGuid.ToString
            End If

            Return _UniqueModelKey
        End Get
    End Property

    ''' <summary>
    ''' Surrounds an included fragment with XML comments that name its cache key, for example
    ''' "lib/a" gives an opening comment line, the fragment, then a closing comment line; the root
    ''' key "main" is returned unwrapped.
    ''' </summary>
    Private Function WrapInIcludeComment(definition As String, p As String) As String
        If p = "main" Then
            Return definition
        End If

        Dim vs As New Text.StringBuilder
        vs.AppendLine($"<!-- INCLUDED FROM {p} -->")
        vs.AppendLine(definition)
        vs.AppendLine($"<!-- END INCLUDE {p} -->")
        Return vs.ToString
    End Function

    Private Function WrapInIcludeCommentJS(definition As String, p As String) As String
        If p = "main" Then
            Return definition
        End If

        Dim vs As New Text.StringBuilder
        vs.AppendLine($"/** INCLUDED FROM {p} **/")
        vs.AppendLine(definition)
        vs.AppendLine($"/** END INCLUDE {p} **/")
        Return vs.ToString
    End Function

    Private _IncludeMatcher As IncludeMatcher

    ''' <summary>
    ''' Created on first use and bound to this provider, so that includes are loaded through
    ''' GetIncludeAsync of this instance.
    ''' </summary>
    Private ReadOnly Property IncludeReplacer As IncludeMatcher
        Get
            If _IncludeMatcher Is Nothing Then _IncludeMatcher = New IncludeMatcher(Me)

            Return _IncludeMatcher
        End Get
    End Property

    ''' <summary>
    ''' Clears only the source cache; dictionaries that were already built stay until
    ''' GetRootDefinitionAsync resets them.
    ''' </summary>
    Public Sub ClearCaches()
        XMLCache.Clear()
    End Sub

    ''' <summary>
    ''' Walks the cache values in dictionary order and applies the selector to each. Null or
    ''' whitespace-only parts are skipped, and each kept part is followed by a newline. For example,
    ''' entries with templates "A", "" and "B" give "A", newline, "B", newline.
    ''' </summary>
    Private Function MergeCacheContents(path As Func(Of XMLSource, String)) As String
        Dim r As String = ""
        For Each i In XMLCache.Values
            Dim m As String = path(i)
            If m Is Nothing OrElse m.Trim = "" Then Continue For
            r = r & m & Environment.NewLine
        Next

        Return r
    End Function

    Public ReadOnly Property MergedXAML As String
        Get
            Dim vs As String = MergeCacheContents(Function(s) s.Templates)

            ' The embedded CustomerResources.xaml body is a format template whose {0} receives the
            ' merged templates; First throws when no resource has that file name.
            Return String.Format(CosmosDBResources.Resources.GetXAML().First(Function(x) x.FileName = "CustomerResources.xaml").Body, vs)
        End Get
    End Property

    Public ReadOnly Property MergedBehavior As String
        Get
            Dim vs As String = MergeCacheContents(Function(s) s.Behavior)

            ' Same pattern with the embedded behavior dictionary template and the merged behavior
            ' fragments.
            Return String.Format(CosmosDBResources.Resources.GetXAML().First(Function(x) x.FileName = "BehaviorDictionary.xml").Body, vs)
        End Get
    End Property

    Public ReadOnly Property MergedScript As String
        Get
            Return MergeCacheContents(Function(s) s.Script)
        End Get
    End Property

    Private _XMLCache As Dictionary(Of String, XMLSource)
    Private ReadOnly Property XMLCache As Dictionary(Of String, XMLSource)
        Get
            If _XMLCache Is Nothing Then
                _XMLCache = New Dictionary(Of String, XMLSource)
            End If

            Return _XMLCache
        End Get
    End Property

    Private _XAMLDictionary As ResourceDictionary
    Public ReadOnly Property XAMLResourceDictionary As ResourceDictionary
        Get
            ' Parses the merged XAML again on every read, and parse errors propagate to the
            ' caller, unlike XAMLDictionary below.
            Return System.Windows.Markup.XamlReader.Load(Global.Extensions.GenerateStreamFromString(Me.MergedXAML))
        End Get
    End Property

    Public ReadOnly Property XAMLDictionary As ResourceDictionary
        Get
            If _XAMLDictionary Is Nothing Then
                ' Built once from the merged XAML with _LastXAMLError passed as the error target;
                ' GetRootDefinitionAsync sets the field back to Nothing to force a rebuild.
                _XAMLDictionary = WPFHelper.TryGetResourceDictionary(MergedXAML, _LastXAMLError)
            End If

            Return _XAMLDictionary
        End Get
    End Property

    Private _BehaviorDictionary As Behaviors.Dictionary
    Public ReadOnly Property BehaviorDictionary As Behaviors.Dictionary
        Get
            If _BehaviorDictionary Is Nothing Then
                Try
                    ' On failure the field stays Nothing and the wrapped error goes to
                    ' _LastBehaviorError, so the next read tries the deserialization again.
                    _BehaviorDictionary = XMLHelper.DeserializeFromString(Of Behaviors.Dictionary)(MergedBehavior)
                Catch ex As Exception
                    _LastBehaviorError = New FrameworkException("Error while Deserializing Behavior Dictionary", ex)
                End Try

            End If

            Return _BehaviorDictionary
        End Get
    End Property

    Private _LoadedDefinition As Definition.DefinitionCollection

    Public ReadOnly Property DefinitionReady As Boolean Implements IResourceProvider.DefinitionReady
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The useStaged argument is not read; the definition is taken from the client environment and
    ''' also stored as the loaded definition.
    ''' </summary>
    Public Function RootDefinition(useStaged As Boolean) As Definition.DefinitionCollection Implements IResourceProvider.RootDefinition
        _LoadedDefinition = WPFServiceLocator.ClientEnvironment.Definition.Resource
        Return _LoadedDefinition
    End Function

    ''' <summary>
    ''' Throws only when nothing is loaded and no compilation error is recorded; after a failed
    ''' compilation it returns Nothing instead.
    ''' </summary>
    Public Function RootDefinition() As DefinitionCollection
        If (_LoadedDefinition Is Nothing) Then
            If (LastCompilationError Is Nothing OrElse LastCompilationError Is NoException.Instance) Then
                Throw (New FrameworkException("Root Definition not ready"))
            End If
        End If

        Return _LoadedDefinition
    End Function

    ''' <summary>
    ''' Both calls to RootDefinition(True) read the client environment again, so Prepare and the
    ''' search setup act on whatever it holds at that moment.
    ''' </summary>
    Public Sub Initialize()
        RootDefinition(True).Prepare()

        log.Info("Preparing Quicksearch")
        SearchOptions.Init(RootDefinition(True), 9999)
    End Sub

    Public Sub PurgeCache()

    End Sub

    Private _LastCompilationError As FrameworkException

    ''' <summary>
    ''' Never returns Nothing: an unset field is replaced by the NoException sentinel, so callers
    ''' compare against NoException.Instance rather than Nothing.
    ''' </summary>
    Public ReadOnly Property LastCompilationError As FrameworkException
        Get
            If (_LastCompilationError Is Nothing) Then
                _LastCompilationError = NoException.Instance
            End If

            Return _LastCompilationError
        End Get
    End Property

    Private _LastXAMLError As FrameworkException

    Public ReadOnly Property LastXAMLError As FrameworkException
        Get
            If (_LastXAMLError Is Nothing) Then
                _LastXAMLError = NoException.Instance
            End If

            Return _LastXAMLError
        End Get
    End Property

    Private _LastBehaviorError As FrameworkException

    Public ReadOnly Property LastBehaviorError As FrameworkException
        Get
            If (_LastBehaviorError Is Nothing) Then
                _LastBehaviorError = NoException.Instance
            End If

            Return _LastBehaviorError
        End Get
    End Property

    Private _LastScriptError As DefinitionException

    ''' <summary>
    ''' Returns the sentinel without storing it.
    ''' </summary>
    Public ReadOnly Property LastScriptError As FrameworkException
        Get
            If (_LastScriptError Is Nothing) Then Return NoException.Instance
            Return _LastScriptError
        End Get
    End Property

    ''' <summary>
    ''' A null or NoException argument clears the field, which the getter then turns back into the
    ''' sentinel. Any other exception is wrapped in a DefinitionException together with the raw XML
    ''' that was being compiled.
    ''' </summary>
    Private Sub SetError(ex As Exception, rawXML As String)
        If (ex Is Nothing) Then
            _LastCompilationError = Nothing
        ElseIf (TypeOf (ex) Is NoException) Then
            _LastCompilationError = Nothing
        Else
            _LastCompilationError = New DefinitionException("uncaught Error while compiling Definition", ex, rawXML)
        End If

        RaisePropertyChanged("LastCompilationError")
    End Sub

    ''' <summary>
    ''' Drops the loaded definition and clears the compilation error, then notifies bindings of
    ''' RootDefinition.
    ''' </summary>
    Public Sub Reset()
        _LoadedDefinition = Nothing
        Me.SetError(NoException.Instance, "")
        Me.RaisePropertyChanged("RootDefinition")
    End Sub

    Private _RootProject As ProjectHeader

    Public ReadOnly Property Project As ProjectHeader
        Get
            Return _RootProject
        End Get
    End Property

    Private _Assemblies As IEnumerable(Of Assembly)

    Private _ServiceDB As ServiceDB

    ''' <summary>
    ''' The constructor used by the MvvmLight IoC container; it takes the project and serialization
    ''' assemblies from the service locator and then runs Initialize.
    ''' </summary>
    <GalaSoft.MvvmLight.Ioc.PreferredConstructor>
    Public Sub New(serviceDB As ServiceDB)
        Me.New(TodoServiceLocator.SessionContext.Project, serviceDB, TodoServiceLocator.SerializationAssemblies)

        Initialize()
    End Sub

    ''' <summary>
    ''' This constructor only stores its arguments; callers must load a definition themselves, as it
    ''' does not call Initialize.
    ''' </summary>
    Public Sub New(sourceProject As ProjectHeader, serviceDB As ServiceDB, assemblies As IEnumerable(Of Assembly))
        _Assemblies = assemblies
        _RootProject = sourceProject
        _ServiceDB = serviceDB
    End Sub

    ''' <summary>
    ''' The parts of one loaded project definition; OriginKey holds the parent ID of the project
    ''' that supplied it.
    ''' </summary>
    Public Class XMLSource
        Public OriginKey, Definition, Behavior, Templates, Script As String
    End Class

    ''' <summary>
    ''' Overridable method that performs some post-processing on the Xml Source before storing it in the cache. 
    ''' If inserting definitions from outside a project is desired, this is the place to do it.
    ''' </summary>
    ''' <param name="newResource">the loaded project</param>
    ''' <param name="cacheKey">the definition path of the loaded project</param>
    Protected Overridable Async Function OnDiscover(newResource As ProjectDefinition, cacheKey As String) As Task
        ' Failures are logged, the entry is removed from the cache and the error is passed
        ' on to the caller.
        Try
            ' The entry is created before its includes are resolved, so OriginKey is set from the
            ' resource even when resolution fails later; an existing entry is reused and its parts
            ' overwritten.
            If Not XMLCache.ContainsKey(cacheKey) Then
                XMLCache(cacheKey) = New XMLSource With {.OriginKey = newResource.ParentID}
            End If

            Dim newCache As XMLSource = XMLCache(cacheKey)
            ' Definition is always replaced, but behavior, templates and script are only replaced
            ' when the resource has them, so a reused entry keeps its earlier values for empty
            ' parts. Script is wrapped without include resolution.
            newCache.Definition = WrapInIcludeComment(Await ResolveIncludes(newResource.XMLBody, AddressOf IncludeDefinition, 0), cacheKey)
            If newResource.BehaviorXML <> "" Then newCache.Behavior = WrapInIcludeComment(Await ResolveIncludes(newResource.BehaviorXML, AddressOf IncludeBehavior, 0), cacheKey)
            If newResource.XAMLResources <> "" Then newCache.Templates = WrapInIcludeComment(Await ResolveIncludes(newResource.XAMLResources, AddressOf IncludeTemplates, 0), cacheKey)
            If newResource.Script <> "" Then newCache.Script = WrapInIcludeCommentJS(newResource.Script, cacheKey)
        Catch ex As Exception
            log.Error(ex, "In OnDiscover")
            ' The partly filled entry is removed so a later merge or LoadIntoCacheAsync does not
            ' see it, and the exception reaches the caller.
            XMLCache.Remove(cacheKey)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Runs replacement passes until one pass leaves the text unchanged. Each inserted fragment is
    ''' the cached, already resolved part of the included source, so a chain A includes B includes C
    ''' usually settles in the second pass.
    ''' </summary>
    Private Async Function ResolveIncludes(sourceCode As String, propertyResolver As IncludeMatcher.SourcePropertyDelegate, Optional depth As Integer = 0) As Task(Of String)
        Dim vs As String = Await IncludeReplacer.ReplaceAsync(sourceCode, propertyResolver)

        If vs <> sourceCode Then
            Return Await ResolveIncludes(vs, propertyResolver, depth + 1)
        End If

        Return vs
    End Function

    ''' <summary>
    ''' Finds Include elements in XML text through the base replacer and replaces each one with the
    ''' selected part of the source its Path attribute names.
    ''' </summary>
    Private Class IncludeMatcher
        Inherits pelnevio.Common.Utilities.RegExUtilities.XMLReplacerBase

        Private _Provider As ServiceResourceProvider

        Private _Cache As Dictionary(Of String, String)

        Public Sub New(provider As ServiceResourceProvider)
            MyBase.New("Include")
            _Provider = provider
            _Cache = New Dictionary(Of String, String)
        End Sub

        Public Sub ClearCache()
            _Cache.Clear()
        End Sub

        Public Delegate Function SourcePropertyDelegate(source As XMLSource, path As String) As String

        ''' <summary>
        ''' The options object is the SourcePropertyDelegate passed to ReplaceAsync; it selects
        ''' which part of the included source replaces the element.
        ''' </summary>
        Protected Overrides Async Function _ReplacementDelegateAsync(attributes As Dictionary(Of String, String), options As Object) As Task(Of String)
            Dim fn As SourcePropertyDelegate = options
            ' An Include element without a Path attribute aborts the whole replacement with an
            ' ArgumentException.
            If Not attributes.ContainsKey("Path") Then
                Throw New ArgumentException("Includepath was not provided")
            End If

            Dim path = attributes("Path")

            If _Cache.ContainsKey(path) Then Return _Cache(path)

            ' Loads the include into the provider cache (or reuses the cached entry), which
            ' resolves that source's own includes first.
            Dim s As XMLSource = Await _Provider.GetIncludeAsync(path)

            Return fn(s, path)
        End Function
    End Class

#Region "Resource"

#End Region

    ''' <summary>
    ''' Fills the check-in package from the current definition and merged caches; any failure is
    ''' logged and reported as False instead of being thrown.
    ''' </summary>
    Public Async Function CheckInDefinition(checkInPackage As ProjectResources, checkInComment As String, checkInVersion As SemVersion) As Task(Of Boolean)
        Try

            If Not DefinitionReady Then
                _LoadedDefinition = Await GetRootDefinitionAsync()

            End If

            If (checkInPackage.Definition Is Nothing) Then checkInPackage.Definition = New CompiledDefinition
            With checkInPackage.Definition
                ' The parameterless RootDefinition is used here, so a missing definition with no
                ' recorded error throws and the method returns False.
                .XMLBody = XMLHelper.SerializeToString(RootDefinition)
                ' Local time of the check-in.
                .CompileDate = DateTime.Now
                .StringVersion = checkInVersion.ToString
                .Comment = checkInComment
            End With

            checkInPackage.XAMLResources = MergedXAML
            checkInPackage.BehaviorDefinitions = MergedBehavior
            checkInPackage.FullScript = MergedScript

            Return True
        Catch ex As Exception
            log.Error(ex, "In CheckInDefinition")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loading errors return Nothing right away and skip the dictionary reset and notifications at
    ''' the end. Deserialization or initialization errors clear the definition but still reach the
    ''' reset.
    ''' </summary>
    Public Async Function GetRootDefinitionAsync(Optional clearCache As Boolean = False) As Task(Of Definition.DefinitionCollection)
        If clearCache Then XMLCache.Clear()

        ' Kept as the raw XML for the error record when loading fails before the cached definition
        ' is read.
        Dim loadedXML As String = "No XML Source"
        Try
            Dim rootdef As ProjectDefinition = Nothing
            Try
                rootdef = Await LoadDefinitionFileAsync(_ServiceDB, _RootProject.ObjectID, "main")

                Await OnDiscover(rootdef, "main")

                ' Uses the include-resolved text from the cache, not the body stored in the
                ' database.
                loadedXML = XMLCache("main").Definition
            Catch ex As Exception
                SetError(ex, loadedXML)

                Return Nothing
            End Try

            ' When given, the serialization assemblies are passed to the deserializer, which can
            ' use them to resolve the types that appear in the XML.
            If _Assemblies IsNot Nothing Then
                _LoadedDefinition = DefinitionBase.Deserialize(Of Definition.DefinitionCollection)(loadedXML, _Assemblies)
            Else
                _LoadedDefinition = DefinitionBase.Deserialize(Of Definition.DefinitionCollection)(loadedXML)
            End If

            With _LoadedDefinition
                ' Setting Loader to this provider gives the definition access to GetResourceAsync
                ' for its own sources while Initialize runs.
                .Loader = Me
                .OriginProjectID = rootdef.ParentID
                .SourcePath = "def:main"
                .RawXML = loadedXML

                Await .Initialize
            End With

            SetError(NoException.Instance, loadedXML)

        Catch ex As Exception
            _LoadedDefinition = Nothing
            SetError(ex, loadedXML)
        End Try

        _XAMLDictionary = Nothing
        ' Reading Count rebuilds the XAML dictionary right away, so LastXAMLError is current
        ' before the notifications below; the behavior dictionary is only rebuilt on its next
        ' read.
        Dim dictionaryCount As Integer = XAMLDictionary.Count
        _BehaviorDictionary = Nothing
        _LastBehaviorError = Nothing

        RaisePropertyChanged("LastCompilationError")
        RaisePropertyChanged("LastXAMLError")
        RaisePropertyChanged("LastBehaviorError")
        RaisePropertyChanged("LastScriptError")
        RaisePropertyChanged("DefinitionReady")

        Return _LoadedDefinition
    End Function

    Public Async Function GetIncludeAsync(path As String) As Task(Of XMLSource)
        ' The include URI is resolved with a fixed origin project ID, so the same path always maps
        ' to the same cache key.
        Dim p As String = Await LoadIntoCacheAsync(New Uri(path), "00000000-0000-0000-0000-000000000000")
        Return XMLCache(p)
    End Function

    ''' <summary>
    ''' Loads the source named by the resource's URI into the cache. For "res" the query without its
    ''' leading "?" is the key, so "res:/lib/colors?Red" looks up "Red" in the deserialized
    ''' ResourceCollection. For "def" the cached XML is deserialized and initialized with this
    ''' provider as its loader. Any other scheme gives Nothing.
    ''' </summary>
    Public Async Function GetResourceAsync(definitionWithSource As ResourceBase) As Task(Of ResourceBase) Implements IResourceProvider.GetResourceAsync
        Dim u As New Uri(definitionWithSource.Source)
        Dim resourcePath As String = Await LoadIntoCacheAsync(u, definitionWithSource.OriginProjectID)
        If u.Scheme = "res" Then
            Dim dbKey = Mid(u.Query, 2)
            Dim vs As ResourceBase = XMLHelper.DeserializeFromString(Of ResourceCollection)(Me.XMLCache(resourcePath).Definition).GetResource(dbKey)
            If vs Is Nothing Then Throw New DefinitionException($"Resource with key {dbKey} not found in ResourceCollection {u.AbsolutePath}")

            ' The resource records the project its source came from, so its own relative URIs
            ' resolve against that project.
            vs.OriginProjectID = Me.XMLCache(resourcePath).OriginKey
            Return vs
        ElseIf u.Scheme = "def" Then
            Dim vd As DefinitionBase = XMLHelper.DeserializeFromString(Of DefinitionBase)(definitionWithSource, Me.XMLCache(resourcePath).Definition)
            With vd
                .Loader = Me
                .OriginProjectID = Me.XMLCache(resourcePath).OriginKey
                .SourcePath = definitionWithSource.Source
                .RawXML = Me.XMLCache(resourcePath).Definition

                Await .Initialize
            End With

            Return vd
        End If

        Return Nothing
    End Function

    Private Async Function LoadIntoCacheAsync(CurrentUri As Uri, OriginProjectID As String) As Task(Of String)
        Dim relPath As String = OriginProjectID & CurrentUri.Host & CurrentUri.AbsolutePath

        If XMLCache.ContainsKey(relPath) Then Return relPath

        Dim rs As ProjectDefinition = Await LoadResourceAsync(CurrentUri, OriginProjectID)

        Await OnDiscover(rs, relPath)

        Return relPath
    End Function

    Private Async Function LoadResourceAsync(uri As Uri, relativeTo As String) As Task(Of ProjectDefinition)
        Dim def As ProjectDefinition = Nothing

        Dim gUri = uri
        If gUri.Host = "" Then
            If Left(gUri.AbsolutePath, 1) = "/" Then
                def = Await LoadDefinitionFileAsync(_ServiceDB, "00000000-0000-0000-0000-000000000000", gUri.AbsolutePath)
            Else
                def = Await LoadDefinitionFileAsync(_ServiceDB, relativeTo, gUri.AbsolutePath)
            End If
        ElseIf gUri.Host = ".." Then
            Dim op As ProjectHeader = Await _ServiceDB.LoadProjectByID(relativeTo)
            def = Await LoadDefinitionFileAsync(_ServiceDB, op.ParentID, gUri.AbsolutePath)
        Else
            Dim op As ProjectHeader = Await _ServiceDB.LoadProjectByName(gUri.Host)
            def = Await LoadDefinitionFileAsync(_ServiceDB, op.ObjectID, gUri.AbsolutePath)
        End If

        Return def
    End Function

    Private Shared Async Function LoadDefinitionFileAsync(fromDB As ServiceDB, projectID As String, definitionPath As String) As Task(Of ProjectDefinition)
        Dim qs As String

        ' Stored definition paths have no leading slash, so "/forms" is queried as "forms".
        If definitionPath.StartsWith("/") Then definitionPath = definitionPath.Substring(1)
        qs = $"c._INF.ProjectID = '{EscapeQueryValue(projectID)}' AND c._INF.DefinitionID='pelnevio.todoService.ProjectDefinition' AND c._DAT.DefinitionPath = '{EscapeQueryValue(definitionPath)}'"
        ' The query is expected to match a stored project definition document; its wrapped object
        ' is cast directly and throws if it is not a ProjectDefinition.
        Dim vs As InternalDBDocument = Await fromDB.LoadWhereAsync(Of InternalDBDocument)(qs, InternalDBDocument.Factory.Default)
        Return DirectCast(vs.WrappedObject, ProjectDefinition)
    End Function

    Private Shared Function EscapeQueryValue(value As String) As String
        If value Is Nothing Then Return value
        ' Backslashes are doubled before quotes are escaped; in the other order the backslash
        ' added for a quote would be doubled too. For example a'b becomes a\'b. A Nothing value is
        ' returned as Nothing.
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' IncludeDefinition, IncludeBehavior and IncludeTemplates are the SourcePropertyDelegate
    ''' targets passed to ResolveIncludes; each picks one part of the included source and wraps it
    ''' with its include path.
    ''' </summary>
    Private Function IncludeDefinition(s As XMLSource, p As String) As String
        Return WrapInIcludeComment(s.Definition, p)
    End Function

    Private Function IncludeBehavior(s As XMLSource, p As String) As String
        Return WrapInIcludeComment(s.Behavior, p)
    End Function

    Private Function IncludeTemplates(s As XMLSource, p As String) As String
        Return WrapInIcludeComment(s.Templates, p)
    End Function

End Class
