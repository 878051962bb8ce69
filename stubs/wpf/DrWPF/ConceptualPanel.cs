// Stand-in for Dr. WPF's ConceptualPanel (DrWPF.Windows.Controls): compile-level replacement, called members only.
// A panel whose Children are only "conceptual": they become neither visual nor logical children of
// the panel. Each one added or removed is handed to OnChildAdded / OnChildRemoved, so a derived
// panel can show it elsewhere. The panel's visual children are only those the derived panel adds
// itself with AddVisualChild.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DrWPF.Windows.Controls
{
    public abstract class ConceptualPanel : Panel
    {
        private readonly List<Visual> _visuals = new List<Visual>();

        protected virtual void OnChildAdded(UIElement child) { }

        protected virtual void OnChildRemoved(UIElement child) { }

        protected override UIElementCollection CreateUIElementCollection(FrameworkElement logicalParent) =>
            new ConceptualCollection(this, logicalParent);

        protected override IEnumerator LogicalChildren => new object[0].GetEnumerator();

        protected override int VisualChildrenCount => _visuals.Count;

        protected override Visual GetVisualChild(int index) => _visuals[index];

        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            if (visualRemoved is Visual removed) _visuals.Remove(removed);
            if (visualAdded is Visual added) _visuals.Add(added);
            base.OnVisualChildrenChanged(visualAdded, visualRemoved);
        }

        private sealed class ConceptualCollection : UIElementCollection
        {
            private readonly ConceptualPanel _owner;
            private readonly List<UIElement> _items = new List<UIElement>();

            public ConceptualCollection(ConceptualPanel owner, FrameworkElement logicalParent) : base(owner, logicalParent)
            {
                _owner = owner;
            }

            public override int Count => _items.Count;

            public override UIElement this[int index]
            {
                get => _items[index];
                set
                {
                    if (value == null) throw new ArgumentNullException(nameof(value));
                    var old = _items[index];
                    if (ReferenceEquals(old, value)) return;
                    _items[index] = value;
                    _owner.OnChildRemoved(old);
                    _owner.OnChildAdded(value);
                }
            }

            public override int Add(UIElement element)
            {
                Insert(_items.Count, element);
                return _items.Count - 1;
            }

            public override void Insert(int index, UIElement element)
            {
                if (element == null) throw new ArgumentNullException(nameof(element));
                _items.Insert(index, element);
                _owner.OnChildAdded(element);
            }

            public override void Remove(UIElement element)
            {
                if (_items.Remove(element)) _owner.OnChildRemoved(element);
            }

            public override void RemoveAt(int index)
            {
                var element = _items[index];
                _items.RemoveAt(index);
                _owner.OnChildRemoved(element);
            }

            public override void RemoveRange(int index, int count)
            {
                var removed = _items.GetRange(index, count);
                _items.RemoveRange(index, count);
                foreach (var element in removed) _owner.OnChildRemoved(element);
            }

            public override void Clear()
            {
                var removed = _items.ToArray();
                _items.Clear();
                foreach (var element in removed) _owner.OnChildRemoved(element);
            }

            public override bool Contains(UIElement element) => _items.Contains(element);

            public override int IndexOf(UIElement element) => _items.IndexOf(element);

            public override void CopyTo(UIElement[] array, int index) => _items.CopyTo(array, index);

            public override void CopyTo(Array array, int index) => ((ICollection)_items).CopyTo(array, index);

            public override IEnumerator GetEnumerator() => _items.GetEnumerator();
        }
    }
}
