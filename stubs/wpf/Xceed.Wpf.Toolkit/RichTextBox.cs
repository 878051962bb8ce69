// Stand-in for Extended WPF Toolkit (Xceed.Wpf.Toolkit.RichTextBox and its formatters): compile-level
// replacement, called members only. Text is kept in step with the document through the formatter.
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Documents;

namespace Xceed.Wpf.Toolkit
{
    public interface ITextFormatter
    {
        string GetText(FlowDocument document);
        void SetText(FlowDocument document, string text);
    }

    /// <summary>Reads and writes the document as RTF.</summary>
    public class RtfFormatter : ITextFormatter
    {
        public string GetText(FlowDocument document)
        {
            var range = new TextRange(document.ContentStart, document.ContentEnd);
            using (var ms = new MemoryStream())
            {
                range.Save(ms, DataFormats.Rtf);
                return Encoding.Default.GetString(ms.ToArray());
            }
        }

        public void SetText(FlowDocument document, string text)
        {
            var range = new TextRange(document.ContentStart, document.ContentEnd);
            if (string.IsNullOrEmpty(text))
            {
                range.Text = "";
                return;
            }
            using (var ms = new MemoryStream(Encoding.Default.GetBytes(text)))
            {
                range.Load(ms, DataFormats.Rtf);
            }
        }
    }

    public interface IRichTextBoxFormatBar
    {
        System.Windows.Controls.RichTextBox Target { get; set; }
        bool PreventDisplayFadeOut { get; }
        void Update();
    }

    public class RichTextBox : System.Windows.Controls.RichTextBox
    {
        private bool _updating;

        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            nameof(Text), typeof(string), typeof(RichTextBox),
            new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnTextPropertyChanged));

        public static readonly DependencyProperty TextFormatterProperty = DependencyProperty.Register(
            nameof(TextFormatter), typeof(ITextFormatter), typeof(RichTextBox), new PropertyMetadata(new RtfFormatter(), OnTextFormatterChanged));

        public string Text
        {
            get => (string)GetValue(TextProperty);
            set => SetValue(TextProperty, value);
        }

        public ITextFormatter TextFormatter
        {
            get => (ITextFormatter)GetValue(TextFormatterProperty);
            set => SetValue(TextFormatterProperty, value);
        }

        private static void OnTextPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) =>
            ((RichTextBox)d).WriteDocument();

        private static void OnTextFormatterChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) =>
            ((RichTextBox)d).WriteDocument();

        private void WriteDocument()
        {
            if (_updating || TextFormatter == null) return;
            _updating = true;
            try { TextFormatter.SetText(Document, Text); }
            finally { _updating = false; }
        }

        protected override void OnTextChanged(System.Windows.Controls.TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (_updating || TextFormatter == null) return;
            _updating = true;
            try { SetCurrentValue(TextProperty, TextFormatter.GetText(Document)); }
            finally { _updating = false; }
        }
    }
}
