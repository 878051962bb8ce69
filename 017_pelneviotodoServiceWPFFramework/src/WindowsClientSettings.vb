Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.ConfigFileBase
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.WPFFramework.ViewModel

<Serializable()>
Public Class WindowsClientSettings
  Inherits ConfigFileBase

  ''' <summary>
  ''' File name of the Stable (production) branch's settings; other branches add their name.
  ''' </summary>
  Public Const ClientSettingsFileName As String = "clientsettings.xml"

  ''' <summary>
  ''' Shared constructor, so the registration is done before any instance is created or read.
  ''' </summary>
  Shared Sub New()
    XMLHelper.Register(Of WindowsClientSettings)(GetType(ViewModelDescriptorBase))
  End Sub

  Public Sub New(ByVal fullPath As String)
    MyBase.New(fullPath)
  End Sub

  ''' <summary>
  ''' Parameterless constructor with an empty path, as XML deserialization needs.
  ''' </summary>
  Public Sub New()
    MyBase.New("")
  End Sub

  Public Property EnableLocalCache As ConfigEntryBoolean = New ConfigEntryBoolean() With {
      .DefaultValue = True
      }

  Public Property LastUserEmail As ConfigEntryString = New ConfigEntryString With {
      .Type = ConfigEntryBase.ConfigEntryTypes.Normal
      }
  Public Property SaveLastUserEmail As ConfigEntryBoolean = New ConfigEntryBoolean() With {
      .DefaultValue = True
      }

  ''' <summary>
  ''' The Client rembers wheter the MainMenu is PIPped or not
  ''' </summary>
  Public Property IsMainMenuPinned As ConfigEntryBoolean = New ConfigEntryBoolean() With {
      .DefaultValue = True
      }

  ''' <summary>
  ''' 1.0 means no scaling.
  ''' </summary>
  Public Property ZoomFactor As ConfigEntryDouble = New ConfigEntryDouble() With {
      .DefaultValue = 1.0
      }
  Public Property LastOpenedPanes As ConfigEntryViewModels = New ConfigEntryViewModels()

  Public Property StylePrimaryColor As ConfigEntryString = New ConfigEntryString

  Public Property StyleSecondaryColor As ConfigEntryString = New ConfigEntryString

  ''' <summary>
  ''' Each Client gets an ID that stays the same until the config file is deleted
  ''' </summary>
  Public Property ClientID As ConfigEntryAutoGuid = New ConfigEntryAutoGuid With {
      .Type = ConfigEntryBase.ConfigEntryTypes.Normal
      }

  ''' <summary>
  ''' Tracks whether latest updates of the application where shown to the user
  ''' </summary>
  Public Property LastShownUpdate As ConfigEntryDate = New ConfigEntryDate()

  ''' <summary>
  ''' Writes the whole object to FullPath, overwriting the existing file.
  ''' </summary>
  Public Overrides Sub _Save()
    XMLHelper.SaveAsXMLFile(Me, FullPath)
  End Sub

End Class
