// Stand-in for gong-wpf-dragdrop (GongSolutions.Wpf.DragDrop): compile-level replacement, called members only.
// The attached properties hook the element's own WPF drag events and hand them to the handlers;
// there is no adorner drawing.
using System;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Markup;

[assembly: XmlnsDefinition("urn:gong-wpf-dragdrop", "GongSolutions.Wpf.DragDrop")]
[assembly: XmlnsPrefix("urn:gong-wpf-dragdrop", "dd")]

namespace GongSolutions.Wpf.DragDrop
{
    public interface IDropTarget
    {
        void DragOver(IDropInfo dropInfo);
        void Drop(IDropInfo dropInfo);
    }

    public interface IDragSource
    {
        void StartDrag(IDragInfo dragInfo);
        bool CanStartDrag(IDragInfo dragInfo);
        void Dropped(IDropInfo dropInfo);
        void DragDropOperationFinished(DragDropEffects operationResult, IDragInfo dragInfo);
        void DragCancelled();
        bool TryCatchOccurredException(Exception exception);
    }

    public interface IDragInfo
    {
        object Data { get; set; }
        DataFormat DataFormat { get; set; }
        DragDropEffects Effects { get; set; }
        /// <summary>The DataContext of the element the drag started on.</summary>
        object SourceItem { get; }
    }

    public interface IDropInfo
    {
        /// <summary>The dragged object; for data from outside, the IDataObject itself.</summary>
        object Data { get; }
        DragDropEffects Effects { get; set; }
        Type DropTargetAdorner { get; set; }
        /// <summary>True lets the drag event go on to other handlers.</summary>
        bool NotHandled { get; set; }
    }

    public class DragInfo : IDragInfo
    {
        public DragInfo(object sourceItem, Point dragStartPosition)
        {
            SourceItem = sourceItem;
            DragStartPosition = dragStartPosition;
            DataFormat = DataFormats.GetDataFormat(DragDrop.DataFormat);
        }

        public object Data { get; set; }
        public DataFormat DataFormat { get; set; }
        public DragDropEffects Effects { get; set; }
        public object SourceItem { get; }
        public Point DragStartPosition { get; }
    }

    public class DropInfo : IDropInfo
    {
        public DropInfo(object data, DragEventArgs e)
        {
            Data = data;
            Effects = e != null ? e.Effects : DragDropEffects.None;
        }

        public object Data { get; }
        public DragDropEffects Effects { get; set; }
        public Type DropTargetAdorner { get; set; }
        public bool NotHandled { get; set; }
    }

    /// <summary>Takes the source item as drag data.</summary>
    public class DefaultDragHandler : IDragSource
    {
        public virtual void StartDrag(IDragInfo dragInfo)
        {
            dragInfo.Data = dragInfo.SourceItem;
            dragInfo.Effects = dragInfo.Data != null ? DragDropEffects.Copy | DragDropEffects.Move : DragDropEffects.None;
        }

        public virtual bool CanStartDrag(IDragInfo dragInfo) => dragInfo.SourceItem != null;
        public virtual void Dropped(IDropInfo dropInfo) { }
        public virtual void DragDropOperationFinished(DragDropEffects operationResult, IDragInfo dragInfo) { }
        public virtual void DragCancelled() { }
        public virtual bool TryCatchOccurredException(Exception exception) => false;
    }

    public static class DropTargetAdorners
    {
        public static Type Highlight => typeof(DropTargetHighlightAdorner);
    }

    /// <summary>Marks the hovered target; this stand-in draws nothing.</summary>
    public class DropTargetHighlightAdorner : Adorner
    {
        public DropTargetHighlightAdorner(UIElement adornedElement) : base(adornedElement) { }
    }

    public static class DragDrop
    {
        /// <summary>Format under which a drag started here carries its object.</summary>
        public const string DataFormat = "GongSolutions.Wpf.DragDrop";

        public static readonly DependencyProperty IsDropTargetProperty = DependencyProperty.RegisterAttached(
            "IsDropTarget", typeof(bool), typeof(DragDrop), new PropertyMetadata(false, OnIsDropTargetChanged));

        public static readonly DependencyProperty DropHandlerProperty = DependencyProperty.RegisterAttached(
            "DropHandler", typeof(IDropTarget), typeof(DragDrop), new PropertyMetadata(null));

        public static readonly DependencyProperty IsDragSourceProperty = DependencyProperty.RegisterAttached(
            "IsDragSource", typeof(bool), typeof(DragDrop), new PropertyMetadata(false, OnIsDragSourceChanged));

        public static readonly DependencyProperty DragHandlerProperty = DependencyProperty.RegisterAttached(
            "DragHandler", typeof(IDragSource), typeof(DragDrop), new PropertyMetadata(null));

        private static readonly DependencyProperty DragStartProperty = DependencyProperty.RegisterAttached(
            "DragStart", typeof(Point?), typeof(DragDrop), new PropertyMetadata(null));

        public static bool GetIsDropTarget(UIElement target) => (bool)target.GetValue(IsDropTargetProperty);
        public static void SetIsDropTarget(UIElement target, bool value) => target.SetValue(IsDropTargetProperty, value);
        public static IDropTarget GetDropHandler(UIElement target) => (IDropTarget)target.GetValue(DropHandlerProperty);
        public static void SetDropHandler(UIElement target, IDropTarget value) => target.SetValue(DropHandlerProperty, value);
        public static bool GetIsDragSource(UIElement source) => (bool)source.GetValue(IsDragSourceProperty);
        public static void SetIsDragSource(UIElement source, bool value) => source.SetValue(IsDragSourceProperty, value);
        public static IDragSource GetDragHandler(UIElement source) => (IDragSource)source.GetValue(DragHandlerProperty);
        public static void SetDragHandler(UIElement source, IDragSource value) => source.SetValue(DragHandlerProperty, value);

        private static void OnIsDropTargetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is UIElement element)) return;
            element.DragOver -= OnDragOver;
            element.DragEnter -= OnDragOver;
            element.Drop -= OnDrop;
            if ((bool)e.NewValue)
            {
                element.AllowDrop = true;
                element.DragEnter += OnDragOver;
                element.DragOver += OnDragOver;
                element.Drop += OnDrop;
            }
        }

        private static void OnIsDragSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is UIElement element)) return;
            element.PreviewMouseLeftButtonDown -= OnMouseDown;
            element.PreviewMouseMove -= OnMouseMove;
            if ((bool)e.NewValue)
            {
                element.PreviewMouseLeftButtonDown += OnMouseDown;
                element.PreviewMouseMove += OnMouseMove;
            }
        }

        private static IDropTarget HandlerOf(UIElement element) =>
            GetDropHandler(element) ?? (element as FrameworkElement)?.DataContext as IDropTarget;

        private static DropInfo MakeDropInfo(DragEventArgs e)
        {
            object data = e.Data.GetDataPresent(DataFormat) ? e.Data.GetData(DataFormat) : e.Data;
            return new DropInfo(data, e);
        }

        private static void OnDragOver(object sender, DragEventArgs e)
        {
            var handler = HandlerOf((UIElement)sender);
            // With no handler found, the event is left to other WPF handlers; gong-wpf-dragdrop
            // uses its default drop handler instead.
            if (handler == null) return;
            var info = MakeDropInfo(e);
            handler.DragOver(info);
            e.Effects = info.Effects;
            e.Handled = !info.NotHandled;
        }

        private static void OnDrop(object sender, DragEventArgs e)
        {
            var handler = HandlerOf((UIElement)sender);
            if (handler == null) return;
            var info = MakeDropInfo(e);
            handler.Drop(info);
            e.Effects = info.Effects;
            e.Handled = !info.NotHandled;
        }

        private static void OnMouseDown(object sender, MouseButtonEventArgs e)
        {
            var element = (UIElement)sender;
            element.SetValue(DragStartProperty, e.GetPosition(element));
        }

        private static void OnMouseMove(object sender, MouseEventArgs e)
        {
            var element = (UIElement)sender;
            var start = (Point?)element.GetValue(DragStartProperty);
            if (start == null || e.LeftButton != MouseButtonState.Pressed) return;
            var delta = e.GetPosition(element) - start.Value;
            if (Math.Abs(delta.X) < SystemParameters.MinimumHorizontalDragDistance &&
                Math.Abs(delta.Y) < SystemParameters.MinimumVerticalDragDistance) return;
            element.SetValue(DragStartProperty, null);

            var handler = GetDragHandler(element) ?? new DefaultDragHandler();
            // The source item here is the element's own DataContext even when the element is an
            // ItemsControl; gong-wpf-dragdrop takes the data item under the mouse.
            var info = new DragInfo((element as FrameworkElement)?.DataContext, start.Value);
            try
            {
                if (!handler.CanStartDrag(info)) return;
                handler.StartDrag(info);
                if (info.Data == null || info.Effects == DragDropEffects.None) return;
                var data = new DataObject(info.DataFormat.Name, info.Data);
                var result = System.Windows.DragDrop.DoDragDrop(element, data, info.Effects);
                if (result == DragDropEffects.None) handler.DragCancelled();
                handler.DragDropOperationFinished(result, info);
            }
            catch (Exception ex) when (handler.TryCatchOccurredException(ex))
            {
            }
        }
    }
}
