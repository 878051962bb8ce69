' Defines behaviors that tie a descriptor to a resolvable value. Each carries a resource name and
' a parameter name for expression resolution. The path variants add an XML attribute "p" that
' names a model property. The begin-date, end-date and duration types differ only in their XML
' names, and duration also carries a unit and a default value.
Imports pelnevio.Common.Collections
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.ViewModelDescriptor
Imports pelnevio.Common.Utilities
Imports Syrenia.Expressions

Namespace ViewModelDescriptor

Public MustInherit Class AssociatedPropertyBase
    Inherits Behaviors.BehaviorBase
    Implements Syrenia.Expressions.IResolvableValue


    Public Property ValueResourceName As String = "" Implements Syrenia.Expressions.IResolvableValue.ValueResourceName


    Public Property ParameterName As String = "" Implements Syrenia.Expressions.IResolvableValue.ParameterName

End Class

Public MustInherit Class AssociatedPropertyPathBase
    Inherits AssociatedPropertyBase

    <Xml.Serialization.XmlAttribute("p")>
    Public Overloads Property Path As String


End Class

<Xml.Serialization.XmlType("BeginDate")>
Public Class TimelineLow
    Inherits AssociatedPropertyPathBase
End Class

<Xml.Serialization.XmlType("EndDate")>
Public Class TimelineHigh
    Inherits AssociatedPropertyPathBase
End Class

<Xml.Serialization.XmlType("Duration")>
Public Class Duration
    Inherits AssociatedPropertyPathBase
    <Xml.Serialization.XmlAttribute>
    Public Property Unit As Units

    Public Enum Units
        ''' <summary>
        ''' The values start at 1, so when the Unit attribute is absent the property stays 0, which
        ''' matches no named unit.
        ''' </summary>
        Seconds = 1
        Minutes = 2
        Hours = 3
    End Enum

    <Xml.Serialization.XmlAttribute>
    Public Property DefaultValue As Double = 0

End Class

End Namespace
