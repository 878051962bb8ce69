// Stand-in for AvalonEdit (ICSharpCode.AvalonEdit): compile-level replacement, called members only.
// A plain control that stores its text and settings; no text view, no highlighting engine.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using ICSharpCode.AvalonEdit.Highlighting;

[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")]
[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit.Highlighting")]
[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit.Search")]
[assembly: XmlnsPrefix("http://icsharpcode.net/sharpdevelop/avalonedit", "avalonedit")]

namespace ICSharpCode.AvalonEdit
{
    public class TextEditor : Control
    {
        /// <summary>
        /// Text here is a dependency property that binds two-way by default, so XAML can bind to
        /// it; in AvalonEdit, Text is a plain property that reads and writes the editor's Document
        /// and cannot be a binding target.
        /// </summary>
        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            nameof(Text), typeof(string), typeof(TextEditor),
            new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public static readonly DependencyProperty SyntaxHighlightingProperty = DependencyProperty.Register(
            nameof(SyntaxHighlighting), typeof(IHighlightingDefinition), typeof(TextEditor), new PropertyMetadata(null));

        public static readonly DependencyProperty ShowLineNumbersProperty = DependencyProperty.Register(
            nameof(ShowLineNumbers), typeof(bool), typeof(TextEditor), new PropertyMetadata(false));

        public static readonly DependencyProperty HorizontalScrollBarVisibilityProperty = DependencyProperty.Register(
            nameof(HorizontalScrollBarVisibility), typeof(ScrollBarVisibility), typeof(TextEditor), new PropertyMetadata(ScrollBarVisibility.Visible));

        public static readonly DependencyProperty VerticalScrollBarVisibilityProperty = DependencyProperty.Register(
            nameof(VerticalScrollBarVisibility), typeof(ScrollBarVisibility), typeof(TextEditor), new PropertyMetadata(ScrollBarVisibility.Visible));

        public string Text
        {
            get => (string)GetValue(TextProperty) ?? "";
            set => SetValue(TextProperty, value);
        }

        public IHighlightingDefinition SyntaxHighlighting
        {
            get => (IHighlightingDefinition)GetValue(SyntaxHighlightingProperty);
            set => SetValue(SyntaxHighlightingProperty, value);
        }

        public bool ShowLineNumbers
        {
            get => (bool)GetValue(ShowLineNumbersProperty);
            set => SetValue(ShowLineNumbersProperty, value);
        }

        public ScrollBarVisibility HorizontalScrollBarVisibility
        {
            get => (ScrollBarVisibility)GetValue(HorizontalScrollBarVisibilityProperty);
            set => SetValue(HorizontalScrollBarVisibilityProperty, value);
        }

        public ScrollBarVisibility VerticalScrollBarVisibility
        {
            get => (ScrollBarVisibility)GetValue(VerticalScrollBarVisibilityProperty);
            set => SetValue(VerticalScrollBarVisibilityProperty, value);
        }
    }
}

namespace ICSharpCode.AvalonEdit.Search
{
    /// <summary>The editor's search box; the stand-in only remembers the editor it serves.</summary>
    public class SearchPanel : Control
    {
        public TextEditor Editor { get; private set; }

        /// <summary>
        /// Only the null check matches AvalonEdit, which also adds a search box and its keyboard
        /// commands to the editor's text area; here the returned panel is attached to nothing and
        /// the editor gets no search.
        /// </summary>
        public static SearchPanel Install(TextEditor editor)
        {
            if (editor == null) throw new ArgumentNullException(nameof(editor));
            return new SearchPanel { Editor = editor };
        }
    }
}

namespace ICSharpCode.AvalonEdit.Highlighting
{
    [TypeConverter(typeof(HighlightingDefinitionTypeConverter))]
    public interface IHighlightingDefinition
    {
        string Name { get; }
    }

    /// <summary>Names the highlightings asked for; each is a definition that carries its name only.</summary>
    public class HighlightingManager
    {
        private readonly Dictionary<string, IHighlightingDefinition> _definitions =
            new Dictionary<string, IHighlightingDefinition>(StringComparer.OrdinalIgnoreCase);

        public static HighlightingManager Instance { get; } = new HighlightingManager();

        /// <summary>
        /// Any non-empty name gives a definition here, made on the first request and reused after
        /// that, and it holds only its name. AvalonEdit returns null for a name that has no
        /// registered definition, and its definitions carry colors and rules.
        /// </summary>
        public IHighlightingDefinition GetDefinition(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            lock (_definitions)
            {
                if (!_definitions.TryGetValue(name, out var def))
                    _definitions[name] = def = new NamedDefinition(name);
                return def;
            }
        }

        private sealed class NamedDefinition : IHighlightingDefinition
        {
            public NamedDefinition(string name) { Name = name; }
            public string Name { get; }
            public override string ToString() => Name;
        }
    }

    /// <summary>Turns SyntaxHighlighting="JSON" in XAML into a definition.</summary>
    public sealed class HighlightingDefinitionTypeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) =>
            sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) =>
            value is string name ? HighlightingManager.Instance.GetDefinition(name) : base.ConvertFrom(context, culture, value);

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) =>
            destinationType == typeof(string) || base.CanConvertTo(context, destinationType);

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) =>
            destinationType == typeof(string) && value is IHighlightingDefinition def ? def.Name : base.ConvertTo(context, culture, value, destinationType);
    }
}
