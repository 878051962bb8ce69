' Describes a backup package as typed config entries: the source database, the backup time, and
' flags that choose which kinds of items go into the backup and whether attachments do. The
' constructor creates every entry, so none of the properties is Nothing when a new instance is
' first used.
Imports FileEncryption

Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.ConfigFileBase

''' <summary>
''' helper class to read from/write to datafiles
''' </summary>
''' <remarks></remarks>
Public Class BackupInfoFile
    Inherits TextFilePackage.PackageInfoBase
    Public Sub New()
        ' SourceDatabase and BackupTime get no value here. Every entry uses the Normal type.
        SourceDatabase = New ConfigEntryString With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal}
        BackupTime = New ConfigEntryDate() With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal}
        ' Default selection: archived items are included, while drafts, deleted and obsolete items
        ' are left out.
        IncludeDrafts = New ConfigEntryBoolean With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal, .Value = False}
        IncludeArchived = New ConfigEntryBoolean With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal, .Value = True}
        IncludeDeleted = New ConfigEntryBoolean With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal, .Value = False}
        IncludeObsolete = New ConfigEntryBoolean With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal, .Value = False}

        ' Attachments are excluded unless set otherwise.
        IncludeAttachments = New ConfigEntryBoolean With {.Type = ConfigEntryBase.ConfigEntryTypes.Normal, .Value = False}

    End Sub

    Public Property SourceDatabase As ConfigEntryString
    Public Property BackupTime As ConfigEntryDate
    Public Property IncludeDrafts As ConfigEntryBoolean
    Public Property IncludeArchived As ConfigEntryBoolean
    Public Property IncludeDeleted As ConfigEntryBoolean
    Public Property IncludeObsolete As ConfigEntryBoolean

    Public Property IncludeAttachments As ConfigEntryBoolean
End Class
