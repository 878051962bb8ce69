' Combinable view-model permission flags, where All is 63, the sum of the six rights 1 through 32.
Namespace Enumerations
<Flags> Public Enum ViewModelRights
  None = 0
  CanSee = 1
  CanEdit = 2
  CanExecute = 4
  CanPrint = 8
  CanExport = 16
  CanDelete = 32

  All = 63
End Enum

End Namespace
