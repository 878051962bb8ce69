' A schedule library that differs from the base library only in its calendar icon and its XML
' descriptor name.
Imports System.Xml.Serialization
Imports pelnevio.todoService.ViewModel

Namespace ViewModel

Public Class ViewScheduleLibrary
    Inherits ViewServiceObjectLibraryBase
 
   Public Sub New(desc As ViewModelDescriptorBase)
      MyBase.New(desc)
   End Sub

   ''' <summary>
   ''' Replaces the base display icon with a calendar icon for this library.
   ''' </summary>
   Protected Overrides Function _GetDisplayIcon() As String
      Return "calendar-week"
   End Function

   <XmlType("Schedule")>
    Public Class Descriptor : Inherits LibraryDescriptorBase(Of ViewScheduleLibrary) : End Class

End Class
End Namespace
