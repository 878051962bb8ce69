' Bit flags for view model descriptors; None is 0, Autostart 1.
Namespace ViewModel

<Flags>
Public Enum ViewModelDescriptorFlags
    None = 0
    Autostart = 1
End Enum

End Namespace
