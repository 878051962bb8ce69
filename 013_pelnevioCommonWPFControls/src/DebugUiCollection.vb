' A UIElementCollection subclass in which each overridden member (Insert, Add, the indexer and
' Count) forwards straight to the base implementation with the same arguments and result, so it
' behaves exactly like the base collection.
Imports System.Windows
Imports System.Windows.Controls

Public Class DebugUiCollection
    Inherits UIElementCollection

    ''' <summary>
    ''' Both parents go to the base: children join the visual parent as visual children and the
    ''' logical parent as logical children.
    ''' </summary>
    Public Sub New(visualParent As UIElement, logicalParent As FrameworkElement)
        MyBase.New(visualParent, logicalParent)
    End Sub

    Public Overrides Sub Insert(index As Integer, element As UIElement)
        MyBase.Insert(index, element)
    End Sub

    Public Overloads Overrides Function Add(element As UIElement) As Integer
        Return MyBase.Add(element)
    End Function

    Default Public Overrides Property Item(index As Integer) As UIElement
        Get
            Return MyBase.Item(index)
        End Get
        Set(ByVal value As UIElement)
            MyBase.Item(index) = value
        End Set
    End Property

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return MyBase.Count
        End Get
    End Property
End Class
