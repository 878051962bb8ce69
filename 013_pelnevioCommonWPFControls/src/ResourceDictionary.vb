''' <summary>
''' This and related classes/methods are necessary because WPF resources are unpackaged xml files,
''' which are not intuitively parsable from a class instance. This works for resources within a single
''' assembly. Use the pelnevio.Resources assembly for multi-assembly projects.
''' </summary>
''' <summary>
''' Empty class that shares its name with System.Windows.ResourceDictionary, so qualify references
''' to either.
''' </summary>
Public Class ResourceDictionary
End Class
