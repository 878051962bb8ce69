// Stand-in for GridExtra (SourceChord.GridExtra.ResponsiveGrid): compile-level replacement, called members only.
// Stores the division count, the breakpoints and each child's column spans; it lays children out
// as a plain Grid (no responsive layout).
using System.Windows;
using System.Windows.Controls;

namespace SourceChord.GridExtra
{
    /// <summary>Widths (device-independent pixels) at which the size class changes.</summary>
    public class BreakPoints
    {
        public double XS_SM { get; set; } = 768;
        public double SM_MD { get; set; } = 992;
        public double MD_LG { get; set; } = 1200;
    }

    public class ResponsiveGrid : Grid
    {
        public static readonly DependencyProperty MaxDivisionProperty = DependencyProperty.Register(
            nameof(MaxDivision), typeof(int), typeof(ResponsiveGrid), new PropertyMetadata(12));

        public static readonly DependencyProperty BreakPointsProperty = DependencyProperty.Register(
            nameof(BreakPoints), typeof(BreakPoints), typeof(ResponsiveGrid), new PropertyMetadata(null));

        /// <summary>Column spans of a child for the XS, SM, MD and LG size classes.</summary>
        public static readonly DependencyProperty XSProperty = Span("XS");
        public static readonly DependencyProperty SMProperty = Span("SM");
        public static readonly DependencyProperty MDProperty = Span("MD");
        public static readonly DependencyProperty LGProperty = Span("LG");

        private static DependencyProperty Span(string name) =>
            DependencyProperty.RegisterAttached(name, typeof(int), typeof(ResponsiveGrid), new PropertyMetadata(0));

        public ResponsiveGrid()
        {
            SetCurrentValue(BreakPointsProperty, new BreakPoints());
        }

        public int MaxDivision { get => (int)GetValue(MaxDivisionProperty); set => SetValue(MaxDivisionProperty, value); }
        public BreakPoints BreakPoints { get => (BreakPoints)GetValue(BreakPointsProperty); set => SetValue(BreakPointsProperty, value); }

        public static int GetXS(DependencyObject obj) => (int)obj.GetValue(XSProperty);
        public static void SetXS(DependencyObject obj, int value) => obj.SetValue(XSProperty, value);
        public static int GetSM(DependencyObject obj) => (int)obj.GetValue(SMProperty);
        public static void SetSM(DependencyObject obj, int value) => obj.SetValue(SMProperty, value);
        public static int GetMD(DependencyObject obj) => (int)obj.GetValue(MDProperty);
        public static void SetMD(DependencyObject obj, int value) => obj.SetValue(MDProperty, value);
        public static int GetLG(DependencyObject obj) => (int)obj.GetValue(LGProperty);
        public static void SetLG(DependencyObject obj, int value) => obj.SetValue(LGProperty, value);
    }
}
