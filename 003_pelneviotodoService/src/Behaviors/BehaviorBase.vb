' Base type for XML-serialized behaviors that may refer, through ResourceKey, to a shared resource
' held in the static Dictionaries stack. Resolve checks the static ResolveCache first and
' Dictionaries otherwise. It keeps a copy per key, gives the caller its own clone and lets
' subclasses copy local overrides onto that clone through _SetOverrides. Child behaviors live in
' Properties and are found by key or by type.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Interfaces

Namespace Behaviors
    Public MustInherit Class BehaviorBase
        Implements IGroupMember
        Implements IUniqueModel


        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        ''' <summary>
        ''' Shared by every behavior in the process, and GetResource reads resources from it, so it
        ''' must be filled before an item with a ResourceKey not yet in ResolveCache is resolved.
        ''' </summary>
        Public Shared Dictionaries As New DictionaryStack

        Public Shared Property ResolveCache As IDictionary(Of String, BehaviorBase)
            Set(value As IDictionary(Of String, BehaviorBase))
                _ResolveCache = value
            End Set
            Get
                ' Created lazily on the first read, so assigning Nothing only makes the next read
                ' build a new, empty dictionary.
                If _ResolveCache Is Nothing Then
                    _ResolveCache = New Dictionary(Of String, BehaviorBase)
                End If
                Return _ResolveCache
            End Get
        End Property
        Private Shared _ResolveCache As IDictionary(Of String, BehaviorBase)
        ''' <summary>
        ''' This item's own resolved copy and the cache entry it was made from.
        ''' </summary>
        Private _Resolved As BehaviorBase
        Private _ResolvedFrom As BehaviorBase

        '###############        Properties        ##############

        <XmlAttribute("k")>
        Public Property Key As String
            Set(value As String)
                _Key = value
            End Set
            Get
                ' An empty key is replaced on its first read by a new GUID string, which then
                ' stays, so a behavior loaded without a k attribute still gets a key of its own;
                ' UniqueModelKey returns the same value.
                If _Key = "" Then
                    _Key = Guid.NewGuid.ToString
                End If
                Return _Key
            End Get
        End Property
        Private _Key As String = ""

        <XmlAttribute("res")>
        Public Property ResourceKey As String

        <XmlElement("Property", GetType(BehaviorBase))>
        Public Property Properties As List(Of BehaviorBase)
            Get
                If _Properties Is Nothing Then _Properties = New List(Of BehaviorBase)
                Return _Properties
            End Get
            Set(value As List(Of BehaviorBase))
                _Properties = value
            End Set
        End Property
        Private _Properties As List(Of BehaviorBase)

        Public Property GroupsList As String = "" Implements IGroupMember.GroupsList
        Public ReadOnly Property UniqueModelKey As String Implements IUniqueModel.UniqueModelKey
            Get
                Return Key
            End Get
        End Property
        '###############        Properties        ##############


        '###############        Functions        ##############

        Public Function GetProperty(key As String) As BehaviorBase
            ' Returns the first child whose Key matches, or Nothing; searching for "" finds
            ' nothing, because a child's empty key becomes a GUID when it is read here.
            Return Properties.Find(Function(p) p.Key = key)
        End Function

        Public Function GetProperty(Of T As BehaviorBase)() As T
            ' Matches T or any subclass of it, returning the first such child or Nothing.
            Return Properties.Find(Function(p) TypeOf (p) Is T)
        End Function

        Public Shared Function GetResource(Of T As BehaviorBase)(key As String, Optional asReference As Boolean = False) As T
            Try
                ' With asReference False (the default), the caller gets a clone, so its edits do
                ' not reach the dictionary entry; any exception is logged and Nothing is returned.
                Dim result = Dictionaries.GetItem(Of T)(key)
                If Not result Is Nothing AndAlso Not asReference Then
                    result = result.CloneViaXMLSerializer()
                End If
                Return result
            Catch ex As Exception
                log.[Error](ex, "Could not resolve Resource {0}", Function() New Object() {key})
            End Try

            Return Nothing
        End Function

        Public Function AutoResolve() As BehaviorBase
            ' Calls Resolve(Of T) by reflection with T set to the runtime type, so a caller
            ' holding a BehaviorBase reference to a ValueBehavior gets a ValueBehavior resolved
            ' result.
            Return GetType(BehaviorBase).GetMethod(NameOf(Resolve)).MakeGenericMethod(Me.GetType).Invoke(Me, Nothing)
        End Function

        Public Function Resolve(Of T As BehaviorBase)() As T
            Dim result As T = Nothing

            ' With an empty ResourceKey no lookup happens, result stays Nothing and the item
            ' itself is returned below.
            If ResourceKey <> "" Then
                ' A cache hit returns a clone of the stored object, made once per item and cache
                ' entry. Only the first lookup goes to Dictionaries.
                If ResolveCache.ContainsKey(ResourceKey) Then
                    If _ResolvedFrom Is ResolveCache(ResourceKey) Then Return _Resolved
                    result = ResolveCache(ResourceKey).CloneViaXMLSerializer()
                Else
                    If Dictionaries Is Nothing Then Throw New Exception("BehaviorDictionary was not initialized")

                    result = GetResource(Of T)(ResourceKey)
                End If
            End If


            Try
                ' When no resource was found, the item stands for itself and nothing is cached or
                ' remembered.
                If result Is Nothing Then
                    result = Me
                Else
                    ' A copy is stored per ResourceKey, so later resolves of this key start from
                    ' the shared definition.
                    If Not ResolveCache.ContainsKey(ResourceKey) Then
                        ResolveCache(ResourceKey) = result.CloneViaXMLSerializer()
                    End If
                    ' Overrides are applied to this item's own copy, so they stay local to it.
                    result._SetOverrides(Me)
                    _ResolvedFrom = ResolveCache(ResourceKey)
                    _Resolved = result
                End If
            Catch ex As Exception
                ' Any exception here is logged and result is returned as it stands.
                log.[Error](ex, "Could not Cast Resource")
            End Try

            Return result
        End Function

        Public Shared Sub ClearCache()
            If ResolveCache IsNot Nothing Then ResolveCache.Clear()
        End Sub

        ''' <summary>
        ''' The default copies nothing from the source; subclasses copy their local values onto the
        ''' resolved copy, and Resolve ignores the return value.
        ''' </summary>
        Protected Overridable Function _SetOverrides(source As BehaviorBase) As Boolean
            Return True
        End Function

        '###############        Functions        ##############

    End Class
End Namespace
