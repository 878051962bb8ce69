' Supplies default JSON values for definition fields and sub-objects. A field with a unique-ID
' generator gets a generator cached per ID name. That generator builds an incrementer factory once
' by evaluating a script, then asks the customer database for the next ID through that factory,
' and string IDs get the generator's prefix. Fields without a generator fall back to the current
' user's document ID, the session user name, or the definition's own default parsing. Sub-objects
' with a numeric default get that many objects, each with a fresh GUID, and anything unhandled
' goes to the fail-safe default.
Imports System.Threading.Tasks
Imports BasicCommon = pelnevio.todoService.Common.TodoServiceLocator
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports Newtonsoft.Json.Linq

Public Class BasicDefaultValueProvider
    Implements IDefaultValueProviderAsync


    ''' <summary>
    ''' Untyped entry point, so callers get the next value as Object without knowing whether the ID
    ''' is a Long or a String.
    ''' </summary>
    Public MustInherit Class ScriptGeneratorBase
        Protected _GeneratorResource As Todoservice.Behaviors.UniqIDGenerator

        Public MustOverride Function NextValueAsync() As System.Threading.Tasks.Task(Of Object)

        Public Sub New(generatorResource As Todoservice.Behaviors.UniqIDGenerator)
            Me._GeneratorResource = generatorResource
        End Sub

        ''' <summary>
        ''' Shared by every provider instance and keyed only by IDName, so the first resource seen
        ''' for a name decides its type and first value for the rest of the process.
        ''' </summary>
        Private Shared _Cache As Dictionary(Of String, ScriptGeneratorBase)

        Public Shared Function GetFrom(generatorResource As Todoservice.Behaviors.UniqIDGenerator) As ScriptGeneratorBase
            If _Cache Is Nothing Then
                _Cache = New Dictionary(Of String, ScriptGeneratorBase)
            End If

            If Not _Cache.ContainsKey(generatorResource.IDName) Then
                Dim result As ScriptGeneratorBase
                ' Any DataType other than LongValue gets a string generator.
                If generatorResource.DataType = Behaviors.UniqIDGenerator.UniqIDTypes.LongValue Then
                    result = New LongScriptGenerator(generatorResource)
                Else
                    result = New StringScriptGenerator(generatorResource)
                End If

                _Cache(generatorResource.IDName) = result
            End If

            Return _Cache(generatorResource.IDName)
        End Function
    End Class

    Public MustInherit Class ScriptGenerator(Of T)
        Inherits ScriptGeneratorBase

        ''' <summary>
        ''' Should just call GenerateFactory with the correct information
        ''' </summary>
        ''' <returns></returns>
        Protected MustOverride Function _GetFactoryAsync() As Task(Of UniqIDFactory(Of T))

        Public Sub New(generatorResource As Todoservice.Behaviors.UniqIDGenerator)
            MyBase.New(generatorResource)
        End Sub

        ''' <summary>
        ''' Built lazily on the first NextValueAsync and then reused, so with the cache the script
        ''' is evaluated once per ID name.
        ''' </summary>
        Dim _Factory As UniqIDFactory(Of T)

        Public Overridable Function FinishValue(generatedValue As T) As T
            Return generatedValue
        End Function

        Protected Function GenerateFactory(generatorType As String, firstValue As T) As Task(Of UniqIDFactory(Of T))
            ' For a Long generator with FirstValue "100" this produces
            ' MakeIncrementerFactory(Scripting.ScriptLongIncrementer,100,…) followed by the
            ' resource's ScriptFunction text. The evaluated result must be a UniqIDFactory(Of T)
            ' or the CType throws.
            Dim scirpt = $"MakeIncrementerFactory(Scripting.{generatorType},{firstValue},{Me._GeneratorResource.ScriptFunction})"
            ' Evaluation runs synchronously; Task.FromResult only wraps the finished factory.
            Return Task.FromResult(CType(WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.Evaluate(scirpt), UniqIDFactory(Of T)))
        End Function

        Public Overrides Async Function NextValueAsync() As Task(Of Object)
            If Me._Factory Is Nothing Then Me._Factory = Await _GetFactoryAsync()

            ' The database receives both the ID name and the factory and returns the next value of
            ' type T.
            Dim ni = Await TodoServiceLocator.CustomerDB.UniqID(Me._GeneratorResource.IDName, Me._Factory)

            Return Me.FinishValue(ni)
        End Function
    End Class

    Public Class LongScriptGenerator
        Inherits ScriptGenerator(Of Long)

        Public Sub New(generatorResource As Todoservice.Behaviors.UniqIDGenerator)
            MyBase.New(generatorResource)
        End Sub

        Protected Overrides Async Function _GetFactoryAsync() As Task(Of UniqIDFactory(Of Long))
            ' Long.Parse throws on a non-integer FirstValue, and that error surfaces on the first
            ' NextValueAsync rather than at construction.
            Return Await Me.GenerateFactory("ScriptLongIncrementer", Long.Parse(_GeneratorResource.FirstValue))
        End Function
    End Class

    Public Class StringScriptGenerator
        Inherits ScriptGenerator(Of String)

        Public Sub New(generatorResource As Todoservice.Behaviors.UniqIDGenerator)
            MyBase.New(generatorResource)
        End Sub

        Public Overrides Function FinishValue(generatedValue As String) As String
            ' Applied after generation, so prefix "T-" and generated "7" give "T-7".
            Return Me._GeneratorResource.Prefix & generatedValue
        End Function

        Protected Overrides Async Function _GetFactoryAsync() As Task(Of UniqIDFactory(Of String))
            ' The quotes make the first value a string literal inside the evaluated script.
            Return Await Me.GenerateFactory("ScriptStringIncrementer", $"'{_GeneratorResource.FirstValue}'")
        End Function
    End Class

    Private Function MakeModelValue(fromValue As Object) As JToken
        ' Every field default leaves in the same AtomicValueModel shape, whatever the raw value's
        ' type.
        Return JObject.FromObject(AtomicValueModel.FromValue(fromValue))
    End Function

    Public Async Function GetDefaultValueAsync(definitionContext As Todoservice.Definition.DefinitionBase) As Task(Of JToken) Implements IDefaultValueProviderAsync.GetDefaultValueAsync
        If TypeOf definitionContext Is DefinitionFieldBase Then

            Dim fieldDefinition = CType(definitionContext, DefinitionFieldBase)

            If Not fieldDefinition.DefaultValueGenerator Is Nothing Then


                ' A configured generator takes precedence over every other kind of default for the
                ' field.
                Dim tvalue = Await ScriptGeneratorBase.GetFrom(fieldDefinition.DefaultValueGenerator.Resolve(Of Behaviors.UniqIDGenerator)).NextValueAsync
                Return MakeModelValue(tvalue)
            Else

                ' Checked before DefinitionDefault, so this field always gets a one-element list
                ' holding the user's document ID.
                If fieldDefinition.ID = "SenderRef" Then
                    Dim userRef = Await WPFServiceLocator.CustomerObjects.GetUserID
                    Return MakeModelValue({userRef.DocumentID}.ToList)
                End If

                ' Only the definition side is lowercased, so "=UserName" and "=USERNAME" both
                ' match.
                If fieldDefinition.DefinitionDefault.ToLower = "=username" Then
                    Return MakeModelValue(BasicCommon.SessionContext.User.UserName)
                End If

                ' Any other default is read by the field's definition (a number, "today").
                If fieldDefinition.DefinitionDefault <> "" Then
                    Return MakeModelValue(New Todoservice.DefaultValueProvider().GetDefaultValue(fieldDefinition))
                End If

            End If
        End If

        ' Fields that produced no value above continue past this check to the fail-safe call at
        ' the end.
        If TypeOf definitionContext Is Todoservice.Definition.DefinitionSubObject Then

            If definitionContext.DefinitionDefault <> "" Then
                Dim def = 0
                ' A non-numeric default falls through to the fail-safe. For "3" the result is an
                ' array of three objects, each holding only a distinct "_objectid". For "0" or a
                ' negative number the loop never runs and the array is empty.
                If Int32.TryParse(definitionContext.DefinitionDefault, def) Then

                    Dim r = New Newtonsoft.Json.Linq.JArray
                    For i = 1 To def
                        Dim obj = New Newtonsoft.Json.Linq.JObject
                        obj.Add("_objectid", JToken.FromObject(Guid.NewGuid.ToString))
                        r.Add(obj)
                    Next

                    Return r
                End If
            End If
        End If

        Return Todoservice.Definition.DefinitionWithItems.FailSaveDefaultData(definitionContext)
    End Function

End Class
