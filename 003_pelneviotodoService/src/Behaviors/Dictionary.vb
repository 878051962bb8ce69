' Keeps an XML-serializable list of behaviors and looks them up either by key or by type plus
' predicate. The shared constructor registers this dictionary with XMLHelper against BehaviorBase
' before its first use. The XmlElement attributes map each element name to the concrete behavior
' type it deserializes as. Every lookup scans Items in order, so when keys repeat, the first
' matching entry wins.
Imports pelnevio.Common.Collections
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Logging

Namespace Behaviors
<Xml.Serialization.XmlRoot("BehaviorDictionary")>
Public Class Dictionary
    Implements IDictionary

    Shared Sub New()
        XMLHelper.Register(Of Dictionary)(GetType(BehaviorBase))
    End Sub

    ''' <summary>
    ''' Returns the first item that is of type T and satisfies the predicate, or Nothing when no
    ''' item does. Items of other types are skipped without being cast.
    ''' </summary>
    Public Function FindFirstItem(Of T As {BehaviorBase})(predicate As Func(Of T, Boolean)) As T
        For Each i In Items
            If TypeOf i Is T AndAlso predicate.Invoke(DirectCast(i, T)) Then
                Return DirectCast(i, T)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches on key alone and then casts. A match of the wrong type raises InvalidCastException,
    ''' and no match raises KeyNotFoundException.
    ''' </summary>
    Public Function GetItem(Of T As {BehaviorBase})(key As String) As T _
            Implements IDictionary.GetItem
        For Each i In Items
            If key = i.Key Then Return DirectCast(i, T)
        Next
        Throw New KeyNotFoundException($"Key {key} not found in BehaviorDictionary")
    End Function


    ''' <summary>
    ''' Uses the same scan as GetItem, but a failed cast is logged as a warning and returns the
    ''' fallback, just as a miss does.
    ''' </summary>
    Public Function TryGetItem(Of T As {BehaviorBase})(key As String, Optional fallback As T = Nothing) As T _
            Implements IDictionary.TryGetItem
        Try
            For Each i In Items
                If key = i.Key Then Return DirectCast(i, T)
            Next
            Return fallback
        Catch ex As Exception
            log.Warn("Key {0} could not be retrieved from Resource Directory", Function() New Object() {key})
            Return fallback
        End Try
    End Function


    <Xml.Serialization.XmlElement("ViewModel", GetType(ViewModel.ViewModelDescriptorBase))>
    <Xml.Serialization.XmlElement("Watcher", GetType(Watcher))>
    <Xml.Serialization.XmlElement("Filter", GetType(Filter))>
    <Xml.Serialization.XmlElement("FieldCollection", GetType(FieldCollection))>
    <Xml.Serialization.XmlElement("LibrarySetup", GetType(LibrarySetup))>
    <Xml.Serialization.XmlElement("DefaultValueGenerator", GetType(UniqIDGenerator))>
    <Xml.Serialization.XmlElement("Item", GetType(BehaviorBase))>
    <Xml.Serialization.XmlElement("Commands", GetType(CommandCollection))>
    Public Property Items As List(Of BehaviorBase) _
            Implements IDictionary.Items
        Get
            ' The list is created on first read, so callers and lookups never see a null list.
            If _Items Is Nothing Then _Items = New List(Of BehaviorBase)
            Return _Items
        End Get
        Set(value As List(Of BehaviorBase))
            _Items = value
        End Set
    End Property
    Private _Items As List(Of BehaviorBase)

    Private Shared log As New LogService(NLog.LogManager.GetCurrentClassLogger)


End Class
End Namespace
