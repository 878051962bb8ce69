' A library view model that runs a user-supplied script over its objects and reports how many it
' changed. RunBulkScriptExecute sends either the selected object or each object in turn to
' RunScriptOn. RunScriptOn gives the script the object's ID and model JSON, and replaces the model
' only if the script returns a string describing a different model. AutoSave decides whether each
' changed object is saved at once or left dirty for SaveAllChangesCommand, and Limit caps how many
' objects a bulk run visits.
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.todoService.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json.Linq
Imports pelnevio.Todo.Localization.Strings

Namespace ViewModel

Public Class ViewJSONLibrary
   Inherits ViewServiceObjectLibraryBase

   ''' <summary>
   ''' When False, a bulk run only marks objects dirty, and the final message reports what would
   ''' have been saved.
   ''' </summary>
   Private _AutoSave As Boolean = False
   Public Property AutoSave As Boolean
      Get
         Return _AutoSave
      End Get
      Set(value As Boolean)
         MyBase.Set(Function() AutoSave, _AutoSave, value)
      End Set
   End Property

   ''' <summary>
   ''' Zero or negative means no cap; with Limit 10 and 50 objects, the loop stops after the tenth
   ''' object, whether or not it changed.
   ''' </summary>
   Private _Limit As Integer
   Public Property Limit As Integer
      Get
         Return _Limit
      End Get
      Set(value As Integer)
         MyBase.Set(Function() Limit, _Limit, value)
      End Set
   End Property

   Private _BulkScript As String
   Public Property BulkScript As String
      Get
         Return _BulkScript
      End Get
      Set(value As String)
         MyBase.Set(Function() BulkScript, _BulkScript, value)
      End Set
   End Property

   Private _SelectedObject As ViewServiceObject
   Public Property SelectedObject As ViewServiceObject
      Get
         Return _SelectedObject
      End Get
      Set(value As ViewServiceObject)
         MyBase.Set(Function() SelectedObject, _SelectedObject, value)
      End Set
   End Property

    Public Property SaveAllChangesCommand As ICommand = New RelayCommand(AddressOf SaveAllChangesExecute, AddressOf SaveAllChangesCanExecute)

    ''' <summary>
    ''' Enables the command only while the base class reports dirty objects.
    ''' </summary>
    Private Function SaveAllChangesCanExecute() As Boolean
      Return DirtyCount > 0
    End Function

    Private Async Sub SaveAllChangesExecute()
      Dim count As Integer = 0
      ' Iterates a snapshot, so changes to Objects during the awaits do not affect this loop.
      For Each o In Objects.ToArray
         If o.IsDirty Then
            Await o.SaveAsync(Nothing)
            ' Counts only objects whose save cleared the dirty flag.
            If Not o.IsDirty Then count += 1
         End If
      Next
      
      WPFServiceLocator.NotifyUser($"{count} Objekte gespeichert", "_ToastNotification")

    End Sub

   Public Property RunBulkScriptCommand As ICommand = New RelayCommand(Of Boolean)(AddressOf RunBulkScriptExecute)
   
   
   Private Async Sub RunBulkScriptExecute(selectedOnly As Boolean)
      If selectedOnly Then
         If SelectedObject Is Nothing Then
            WPFServiceLocator.NotifyUser("Kein Objekt ausgewählt", "_ToastNotification")
            Return
         End If
         
         If Await RunScriptOn(SelectedObject) AndAlso AutoSave Then
            Await SelectedObject.SaveAsync(Nothing)
         End If
      Else
         Dim count As Integer = 0
         Dim changed As Integer = 0
      
         For Each o In Objects.ToArray
            If Await RunScriptOn(o) Then
               If AutoSave Then
                  Await o.SaveAsync(Nothing)
               End If
               ' Pauses 100 ms after each changed object, whether or not it was saved.
               Await Task.Delay(100)
               changed += 1
            End If
            
            count += 1
            ' Posts progress to the status bar after the 10th, 20th and later objects.
            If count Mod 10 = 0 Then WPFServiceLocator.NotifyUser($"{changed} von {count} Objekten gespeichert", "_MainStatusBar")
               
            ' count is incremented before this check, so Limit 5 visits exactly five objects.
            If Limit > 0 AndAlso count >= Limit Then
               Exit For         
            End If
            
         Next
         
         If AutoSave Then
            WPFServiceLocator.NotifyUser($"{changed} von {count} Objekten gespeichert", "_ToastNotification")
         Else
            WPFServiceLocator.NotifyUser($"{changed} von {count} Objekten wären gespeichert worden", "_ToastNotification")
         End If
         
      End If

    End Sub

   Private Async Function RunScriptOn(o As ViewServiceObject) As Task(Of Boolean)
      ' The result is used only if it is a String, which is parsed as the new model JSON.
      Dim resObj = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.RunAsync(New ScriptHostObject(o.ID, o.Model.GetJObject(Nothing)), BulkScript)
      If TypeOf resObj Is String Then
         Dim newModel As New TodoObjectModel(resObj.ToString)
         ' A non-string or unchanged result returns False and leaves IsDirty untouched.
         If Not o.Model.Equals(newModel) Then
            o.SetModel(newModel)
            o.IsDirty = True
            Return True
         End If      
      End If
      
      Return False
   End Function
   
   Public Sub New(desc As ViewModelDescriptorBase)
      MyBase.New(desc)
   End Sub

   ''' <summary>
   ''' Gives the descriptor the XML element name "JSON" when serialized.
   ''' </summary>
   <XmlType("JSON")>
   Public Class Descriptor : Inherits LibraryDescriptorBase(Of ViewJSONLibrary) : End Class

End Class
End Namespace
