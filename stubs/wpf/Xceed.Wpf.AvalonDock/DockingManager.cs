// Stand-in for AvalonDock (Xceed.Wpf.AvalonDock): compile-level replacement, called members only.
// The manager stores its sources, selectors and layout; it docks and draws nothing. The layout
// serializer writes and reads the manager's LayoutRoot as XML.
using System;
using System.Collections;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Xml.Serialization;
using Xceed.Wpf.AvalonDock.Layout;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/avalondock", "Xceed.Wpf.AvalonDock")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/avalondock", "Xceed.Wpf.AvalonDock.Layout")]
[assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/avalondock", "xcad")]

namespace Xceed.Wpf.AvalonDock
{
    public class DockingManager : Control
    {
        public static readonly DependencyProperty LayoutProperty = DependencyProperty.Register(
            nameof(Layout), typeof(LayoutRoot), typeof(DockingManager), new PropertyMetadata(null));
        public static readonly DependencyProperty AnchorablesSourceProperty = DependencyProperty.Register(
            nameof(AnchorablesSource), typeof(IEnumerable), typeof(DockingManager), new PropertyMetadata(null));
        public static readonly DependencyProperty DocumentsSourceProperty = DependencyProperty.Register(
            nameof(DocumentsSource), typeof(IEnumerable), typeof(DockingManager), new PropertyMetadata(null));
        public static readonly DependencyProperty LayoutItemTemplateSelectorProperty = DependencyProperty.Register(
            nameof(LayoutItemTemplateSelector), typeof(DataTemplateSelector), typeof(DockingManager), new PropertyMetadata(null));
        public static readonly DependencyProperty LayoutItemContainerStyleSelectorProperty = DependencyProperty.Register(
            nameof(LayoutItemContainerStyleSelector), typeof(StyleSelector), typeof(DockingManager), new PropertyMetadata(null));

        public DockingManager()
        {
            SetCurrentValue(LayoutProperty, new LayoutRoot());
        }

        public LayoutRoot Layout { get => (LayoutRoot)GetValue(LayoutProperty); set => SetValue(LayoutProperty, value); }
        /// <summary>
        /// The items in both sources are only stored here; AvalonDock creates a layout item for
        /// each one and places it in Layout.
        /// </summary>
        public IEnumerable AnchorablesSource { get => (IEnumerable)GetValue(AnchorablesSourceProperty); set => SetValue(AnchorablesSourceProperty, value); }
        public IEnumerable DocumentsSource { get => (IEnumerable)GetValue(DocumentsSourceProperty); set => SetValue(DocumentsSourceProperty, value); }
        public DataTemplateSelector LayoutItemTemplateSelector { get => (DataTemplateSelector)GetValue(LayoutItemTemplateSelectorProperty); set => SetValue(LayoutItemTemplateSelectorProperty, value); }
        public StyleSelector LayoutItemContainerStyleSelector { get => (StyleSelector)GetValue(LayoutItemContainerStyleSelectorProperty); set => SetValue(LayoutItemContainerStyleSelectorProperty, value); }
    }
}

namespace Xceed.Wpf.AvalonDock.Layout
{
    /// <summary>The saved arrangement of the manager's content.</summary>
    [XmlRoot("LayoutRoot")]
    public class LayoutRoot
    {
    }
}

namespace Xceed.Wpf.AvalonDock.Layout.Serialization
{
    public class XmlLayoutSerializer
    {
        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(LayoutRoot));

        public XmlLayoutSerializer(DockingManager manager)
        {
            Manager = manager ?? throw new ArgumentNullException(nameof(manager));
        }

        public DockingManager Manager { get; }

        public void Serialize(TextWriter writer) => Serializer.Serialize(writer, Manager.Layout ?? new LayoutRoot());

        /// <summary>
        /// This LayoutRoot has no members, so a saved arrangement comes back empty and replaces the
        /// manager's layout whole. AvalonDock rebuilds the saved panes and documents and reattaches
        /// their content.
        /// </summary>
        public void Deserialize(TextReader reader) => Manager.Layout = (LayoutRoot)Serializer.Deserialize(reader);
    }
}
