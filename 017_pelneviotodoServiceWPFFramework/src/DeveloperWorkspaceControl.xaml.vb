' A templated WPF control that hosts an AvalonDock DockingManager taken from its template and
' keeps the user's docking layout between runs. When the control loads, it restores the layout
' from devlayout.xml in the application data folder. It also registers a shutdown action that
' writes the current layout back to the same file. The template must be applied before Loaded so
' the serializer has a DockingManager to work with. Five dependency properties expose the
' anchorable and document collections and the style and template selectors as bindable values.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports pelnevio.Common
Imports pelnevio.Common.Logging
Imports pelnevio.Common.WPFFramework
Imports Xceed.Wpf.AvalonDock.Layout
Imports Xceed.Wpf.AvalonDock
Imports Xceed.Wpf.AvalonDock.Layout.Serialization
Imports System.Windows.Markup
Imports NLog
Imports System.IO
Imports System.Windows


Public Class DeveloperWorkspaceControl
    Inherits Control

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Private DockingMangerControl As DockingManager

    Sub New()
    End Sub


    ''' <summary>
    ''' Makes WPF look up the control's default style by this type, so its look comes from the theme
    ''' style rather than the base Control style.
    ''' </summary>
    Shared Sub New()
        'in seprates xaml file has no effect in design view
        'to see layout with grouped PersonGridControls you can set stly in generic xaml
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DeveloperWorkspaceControl), New FrameworkPropertyMetadata(GetType(DeveloperWorkspaceControl)))
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Looks up the template part named "_DockManager"; if the template has no such part the
        ' field stays Nothing, and a part of another type makes the cast throw.
        DockingMangerControl = CType(GetTemplateChild("_DockManager"), DockingManager)
    End Sub
    Private Function GetLayoutFileName() As String
        Return Path.Combine(WPFServiceLocator.AppDataFolder, "devlayout.xml")
    End Function

    Private Sub SaveDockLayout()
        ' StreamWriter creates or overwrites the file, so each save fully replaces the previous
        ' layout; errors here are not caught.
        Using sw As New StreamWriter(GetLayoutFileName)
            Dim serializer As New XmlLayoutSerializer(DockingMangerControl)
            serializer.Serialize(sw)
        End Using
        log.Info("Dev Layout Saved")
    End Sub

    Private Sub LoadDockLayout()
        ' A missing or unreadable file, as on first run, is only logged as a warning, and the
        ' control keeps the layout defined by its template.
        Try
            Using sr As New StreamReader(GetLayoutFileName)
                Dim serializer As New XmlLayoutSerializer(DockingMangerControl)
                serializer.Deserialize(sr)
            End Using
        Catch ex As Exception
            log.Warn(ex, "DockLayout will be saved on shutdown")
        End Try

        ' Registered whether or not loading succeeded, so a layout file exists after the first
        ' shutdown.
        WPFServiceLocator.ShutdownActions.Add(Sub()
                                                  SaveDockLayout()
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Runs after the template has been applied, so DockingMangerControl is set by the time the
    ''' layout is read.
    ''' </summary>
    Private Sub DeveloperWorkspaceControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadDockLayout()
    End Sub

    ''' <summary>
    ''' All five properties default to Nothing and hold their values in the WPF property system, so
    ''' they can be set by binding, style or template.
    ''' </summary>
    Public Shared ReadOnly AnchorablesProperty As DependencyProperty = DependencyProperty.Register(NameOf(Anchorables), GetType(System.Collections.IEnumerable), GetType(DeveloperWorkspaceControl), New PropertyMetadata(Nothing))
    Public Shared ReadOnly DocumentsProperty As DependencyProperty = DependencyProperty.Register(NameOf(Documents), GetType(System.Collections.IEnumerable), GetType(DeveloperWorkspaceControl), New PropertyMetadata(Nothing))
    Public Shared ReadOnly ItemStyleSelectorProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemStyleSelector), GetType(StyleSelector), GetType(DeveloperWorkspaceControl), New PropertyMetadata(Nothing))
    Public Shared ReadOnly TemplatesProperty As DependencyProperty = DependencyProperty.Register(NameOf(Templates), GetType(DataTemplateSelector), GetType(DeveloperWorkspaceControl), New PropertyMetadata(Nothing))
    Public Shared ReadOnly ItemTemplatesProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemTemplates), GetType(DataTemplateSelector), GetType(DeveloperWorkspaceControl), New PropertyMetadata(Nothing))

    Public Property Anchorables As System.Collections.IEnumerable
        Get
            Return CType(GetValue(AnchorablesProperty), System.Collections.IEnumerable)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(AnchorablesProperty, value)
        End Set
    End Property

    Public Property Documents As System.Collections.IEnumerable
        Get
            Return CType(GetValue(DocumentsProperty), System.Collections.IEnumerable)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(DocumentsProperty, value)
        End Set
    End Property

    Public Property ItemStyleSelector As StyleSelector
        Get
            Return CType(GetValue(ItemStyleSelectorProperty), StyleSelector)
        End Get
        Set(value As StyleSelector)
            SetValue(ItemStyleSelectorProperty, value)
        End Set
    End Property

    Public Property Templates As DataTemplateSelector
        Get
            Return CType(GetValue(TemplatesProperty), DataTemplateSelector)
        End Get
        Set(value As DataTemplateSelector)
            SetValue(TemplatesProperty, value)
        End Set
    End Property

    Public Property ItemTemplates As DataTemplateSelector
        Get
            Return CType(GetValue(ItemTemplatesProperty), DataTemplateSelector)
        End Get
        Set(value As DataTemplateSelector)
            SetValue(ItemTemplatesProperty, value)
        End Set
    End Property
End Class
