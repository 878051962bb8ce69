' A base for panels that keep children as logical children but display them inside one separate
' host panel. A derived class supplies the host through GetVisualHost and turns each child into
' the element to host through GetVisualFromChild. Elements keeps that mapping so removal finds the
' right element. The host is added as a visual child at the first measure, and measure and arrange
' pass straight through to it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DrWPF.Windows.Controls


Public MustInherit Class VisualHostPanelBase
    Inherits ConceptualPanel

    Private _VisualHost As Panel
    Private _VisualHostWasAdded As Boolean = False
    Protected MustOverride Function GetVisualHost() As Panel

    ''' <summary>
    ''' Maps each logical child to the element placed in the host; the two may be the same object.
    ''' </summary>
    Protected Elements As New Dictionary(Of UIElement, UIElement)

    Protected MustOverride Function GetVisualFromChild(child As UIElement) As UIElement


    Public Shared ReadOnly VisualHostStyleProperty As DependencyProperty =
        DependencyProperty.Register("VisualHostStyle", GetType(Style),
        GetType(VisualHostPanelBase), New PropertyMetadata(Nothing))


#Region " Properties "

    Public Property VisualHostStyle As Style
        Get
            Return GetValue(VisualHostStyleProperty)
        End Get
        Set(ByVal value As Style)
            SetValue(VisualHostStyleProperty, value)
        End Set
    End Property

#End Region


#Region " Properties "

    ''' <summary>
    ''' Created once, on first access, from GetVisualHost; that first access may come from
    ''' OnChildAdded rather than from layout.
    ''' </summary>
    Protected ReadOnly Property VisualHost() As Panel
        Get
            If _VisualHost Is Nothing Then
                _VisualHost = GetVisualHost()
            End If

            Return _VisualHost
        End Get
    End Property

    ''' <summary>
    ''' Adds the host to the visual tree once, before its first measure, then reports the host's
    ''' desired size as this panel's size.
    ''' </summary>
    Protected Overrides Function MeasureOverride(availableSize As Size) As Size

        If Not _VisualHostWasAdded Then
            AddVisualChild(VisualHost)
            _VisualHostWasAdded = True
        End If

        VisualHost.Measure(availableSize)
        Return VisualHost.DesiredSize
    End Function

    ''' <summary>
    ''' The host fills the whole final size from the origin.
    ''' </summary>
    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        VisualHost.Arrange(New Rect(New Point(), finalSize))

        Return finalSize
    End Function


    ''' <summary>
    ''' Sealed, so derived classes react through AfterChildAdded instead. A child already in
    ''' Elements is not hosted again, but AfterChildAdded still runs.
    ''' </summary>
    Protected NotOverridable Overrides Sub OnChildAdded(child As UIElement)
        If child Is VisualHost Then Exit Sub 'ensure we aren't responding to the visual host being added...at least I don't *think* we need to do so...that would screw us up for sure :)

        If Not Elements.ContainsKey(child) Then
            Dim vch = GetVisualFromChild(child)

            VisualHost.Children.Add(vch)
            Elements(child) = vch
        End If

        AfterChildAdded()
    End Sub

    ''' <summary>
    ''' Removes the mapped element from the host. AfterChildRemoved runs even for a child that was
    ''' never mapped.
    ''' </summary>
    Protected NotOverridable Overrides Sub OnChildRemoved(child As UIElement)
        If Elements.ContainsKey(child) Then
            VisualHost.Children.Remove(Elements(child))
            Elements.Remove(child)
        End If

        AfterChildRemoved()
    End Sub

    Public Overridable Sub AfterChildAdded()

    End Sub

    Public Overridable Sub AfterChildRemoved()

    End Sub

#End Region

End Class
