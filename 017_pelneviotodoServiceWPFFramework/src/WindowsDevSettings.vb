Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.ConfigFileBase
Imports pelnevio.todoService.Enumerations

Public Class WindowsDevSettings
  Inherits ConfigFileBase

  ''' <summary>
  ''' File name of the Stable (production) branch's developer settings; other branches add their
  ''' name.
  ''' </summary>
  Public Const DevSettingsFileName As String = "Devsettings.xml"

  Public Sub New(ByVal fullPath As String)
    MyBase.New(fullPath)
  End Sub

  Public Sub New()
    MyBase.New("")
  End Sub

  ''' <summary>
  ''' A Normal entry, like the client's LastUserEmail.
  ''' </summary>
  Public Property LastDevUserEmail As ConfigEntryString = New ConfigEntryString With {
      .Type = ConfigEntryBase.ConfigEntryTypes.Normal
      }

  ''' <summary>
  ''' A plain property, not a config entry, so it carries no default or entry type.
  ''' </summary>
  Public Property UseDeploymentStage As DeploymentStages

  Public Overrides Sub _Save()
    XMLHelper.SaveAsXMLFile(Me, FullPath)
  End Sub

End Class
