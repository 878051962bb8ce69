// Stand-in for Extended WPF Toolkit and Toolkit Plus (Xceed.Wpf.Toolkit): compile-level replacement,
// called members only. Each control derives from the nearest WPF control and stores its values;
// there are no templates and no drawing.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")]
[assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")]

namespace Xceed.Wpf.Toolkit
{
    public class BusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
            nameof(IsBusy), typeof(bool), typeof(BusyIndicator), new PropertyMetadata(false));

        public bool IsBusy
        {
            get => (bool)GetValue(IsBusyProperty);
            set => SetValue(IsBusyProperty, value);
        }

        public static readonly DependencyProperty BusyContentProperty = DependencyProperty.Register(
            nameof(BusyContent), typeof(object), typeof(BusyIndicator), new PropertyMetadata(null));

        public object BusyContent
        {
            get => GetValue(BusyContentProperty);
            set => SetValue(BusyContentProperty, value);
        }
    }

    public class WatermarkTextBox : TextBox
    {
        public static readonly DependencyProperty WatermarkProperty = DependencyProperty.Register(
            nameof(Watermark), typeof(object), typeof(WatermarkTextBox), new PropertyMetadata(null));

        public object Watermark
        {
            get => GetValue(WatermarkProperty);
            set => SetValue(WatermarkProperty, value);
        }
    }

    /// <summary>Two thumbs on one track: the selected window LowerValue..HigherValue inside Minimum..Maximum.</summary>
    public class RangeSlider : Control
    {
        public static readonly DependencyProperty MinimumProperty = Register(nameof(Minimum), 0d);
        public static readonly DependencyProperty MaximumProperty = Register(nameof(Maximum), 1d);
        public static readonly DependencyProperty LowerValueProperty = Register(nameof(LowerValue), 0d);
        public static readonly DependencyProperty HigherValueProperty = Register(nameof(HigherValue), 1d);
        public static readonly DependencyProperty MinRangeProperty = Register(nameof(MinRange), 0d);
        public static readonly DependencyProperty TickFrequencyProperty = Register(nameof(TickFrequency), 1d);

        /// <summary>
        /// This metadata has no coerce callback, so LowerValue may exceed HigherValue or leave
        /// Minimum..Maximum, and MinRange is never enforced. The toolkit's RangeSlider keeps the
        /// two values ordered and within its range.
        /// </summary>
        private static DependencyProperty Register(string name, double defaultValue) =>
            DependencyProperty.Register(name, typeof(double), typeof(RangeSlider),
                new FrameworkPropertyMetadata(defaultValue, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public double Minimum { get => (double)GetValue(MinimumProperty); set => SetValue(MinimumProperty, value); }
        public double Maximum { get => (double)GetValue(MaximumProperty); set => SetValue(MaximumProperty, value); }
        public double LowerValue { get => (double)GetValue(LowerValueProperty); set => SetValue(LowerValueProperty, value); }
        public double HigherValue { get => (double)GetValue(HigherValueProperty); set => SetValue(HigherValueProperty, value); }
        public double MinRange { get => (double)GetValue(MinRangeProperty); set => SetValue(MinRangeProperty, value); }
        public double TickFrequency { get => (double)GetValue(TickFrequencyProperty); set => SetValue(TickFrequencyProperty, value); }
    }

    public class DateTimePicker : Control
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            nameof(Value), typeof(DateTime?), typeof(DateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public DateTime? Value
        {
            get => (DateTime?)GetValue(ValueProperty);
            set => SetValue(ValueProperty, value);
        }
    }

    public class WizardPage : ContentControl
    {
    }

    public enum FrameType
    {
        Circular
    }

    public class Magnifier : Control
    {
        public static readonly DependencyProperty RadiusProperty = DependencyProperty.Register(
            nameof(Radius), typeof(double), typeof(Magnifier), new PropertyMetadata(125d));

        public static readonly DependencyProperty ZoomFactorProperty = DependencyProperty.Register(
            nameof(ZoomFactor), typeof(double), typeof(Magnifier), new PropertyMetadata(0.5d));

        public static readonly DependencyProperty FrameTypeProperty = DependencyProperty.Register(
            nameof(FrameType), typeof(FrameType), typeof(Magnifier), new PropertyMetadata(FrameType.Circular));

        public double Radius { get => (double)GetValue(RadiusProperty); set => SetValue(RadiusProperty, value); }
        public double ZoomFactor { get => (double)GetValue(ZoomFactorProperty); set => SetValue(ZoomFactorProperty, value); }
        public FrameType FrameType { get => (FrameType)GetValue(FrameTypeProperty); set => SetValue(FrameTypeProperty, value); }
    }

    /// <summary>Holds the magnifier attached to an element.</summary>
    public static class MagnifierManager
    {
        public static readonly DependencyProperty MagnifierProperty = DependencyProperty.RegisterAttached(
            "Magnifier", typeof(Magnifier), typeof(MagnifierManager), new PropertyMetadata(null));

        public static Magnifier GetMagnifier(UIElement element) => (Magnifier)element.GetValue(MagnifierProperty);
        /// <summary>
        /// In this stub, setting the attached property only stores the Magnifier. In the toolkit,
        /// attaching it also makes the magnifier appear over the element under the mouse.
        /// </summary>
        public static void SetMagnifier(UIElement element, Magnifier value) => element.SetValue(MagnifierProperty, value);
    }

    // Toolkit Plus (Material*) controls.

    public class MaterialButton : Button
    {
    }

    public class MaterialDropDown : ContentControl
    {
    }

    public class MaterialTabControl : TabControl
    {
    }

    public class MaterialTabItem : TabItem
    {
    }

    /// <summary>Screen positions; callers pass them as numbers (3 by default, 7 for the login view).</summary>
    public enum MaterialToastLocationEnum
    {
        Default = 0,
        TopLeft = 1,
        TopCenter = 2,
        TopRight = 3,
        CenterLeft = 4,
        Center = 5,
        CenterRight = 6,
        BottomLeft = 7,
        BottomCenter = 8,
        BottomRight = 9
    }

    /// <summary>A notification over its owner element; the stand-in records that it was shown.</summary>
    public class MaterialToast : ContentControl
    {
        public static readonly DependencyProperty LocationProperty = DependencyProperty.Register(
            nameof(Location), typeof(MaterialToastLocationEnum), typeof(MaterialToast), new PropertyMetadata(MaterialToastLocationEnum.TopRight));

        public static readonly DependencyProperty SlidingDirectionProperty = DependencyProperty.Register(
            nameof(SlidingDirection), typeof(Orientation), typeof(MaterialToast), new PropertyMetadata(Orientation.Vertical));

        public static readonly DependencyProperty DisplayTimeProperty = DependencyProperty.Register(
            nameof(DisplayTime), typeof(TimeSpan), typeof(MaterialToast), new PropertyMetadata(TimeSpan.FromSeconds(5)));

        public static readonly DependencyProperty IsCloseButtonVisibleProperty = DependencyProperty.Register(
            nameof(IsCloseButtonVisible), typeof(bool), typeof(MaterialToast), new PropertyMetadata(true));

        public static readonly DependencyProperty CornerRadiusProperty = DependencyProperty.Register(
            nameof(CornerRadius), typeof(CornerRadius), typeof(MaterialToast), new PropertyMetadata(new CornerRadius()));

        public MaterialToast(FrameworkElement owner)
        {
            Owner = owner;
        }

        public FrameworkElement Owner { get; }

        public MaterialToastLocationEnum Location { get => (MaterialToastLocationEnum)GetValue(LocationProperty); set => SetValue(LocationProperty, value); }
        public Orientation SlidingDirection { get => (Orientation)GetValue(SlidingDirectionProperty); set => SetValue(SlidingDirectionProperty, value); }
        public TimeSpan DisplayTime { get => (TimeSpan)GetValue(DisplayTimeProperty); set => SetValue(DisplayTimeProperty, value); }
        public bool IsCloseButtonVisible { get => (bool)GetValue(IsCloseButtonVisibleProperty); set => SetValue(IsCloseButtonVisibleProperty, value); }
        public CornerRadius CornerRadius { get => (CornerRadius)GetValue(CornerRadiusProperty); set => SetValue(CornerRadiusProperty, value); }

        public bool IsShown { get; private set; }

        /// <summary>
        /// Only sets IsShown: nothing is displayed, the owner is not used, and DisplayTime closes
        /// nothing. The toolkit's ShowToast displays the toast over its owner.
        /// </summary>
        public void ShowToast()
        {
            IsShown = true;
        }
    }
}
