' Declares an empty class that adds no members of its own.
Imports pelnevio.Common.WPFControls

Public Class PropertyFilter
End Class
