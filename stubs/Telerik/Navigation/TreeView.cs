// Stand-in for Telerik UI for WPF, assembly Telerik.Windows.Controls.Navigation: RadTreeView and its
// items, events and the drag-drop attached property the views use. Compile-only (WPF does not run here).
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]

namespace Telerik.Windows.Controls
{
    public class RadTreeView : ItemsControl
    {
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperty.Register(nameof(SelectedItem), typeof(object), typeof(RadTreeView),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
        /// <summary>
        /// These are plain CLR properties in this stub, so a data binding cannot target them,
        /// unlike Telerik, where they are dependency properties of RadTreeView.
        /// </summary>
        public bool IsEditable { get; set; }
        public DataTemplate ItemEditTemplate { get; set; }
        public bool IsDragTooltipEnabled { get; set; }
        public bool ShowLines { get; set; }
        public SelectionMode SelectionMode { get; set; }

        /// <summary>
        /// ItemDoubleClick, PreviewEdited and Edited are never raised in this stub, unlike Telerik,
        /// whose tree view raises ItemDoubleClick when an item is double-clicked and PreviewEdited
        /// and Edited when an item's edit is committed.
        /// </summary>
        public event EventHandler<RadRoutedEventArgs> ItemDoubleClick;
        public event EventHandler<RadTreeViewItemEditedEventArgs> PreviewEdited;
        public event EventHandler<RadTreeViewItemEditedEventArgs> Edited;
        public event EventHandler<RadTreeViewItemPreparedEventArgs> ItemPrepared;

        /// <summary>Container of the selected item, searched through all levels.</summary>
        public RadTreeViewItem SelectedContainer => SelectedItem == null ? null : ContainerFromItemRecursive(SelectedItem);

        /// <summary>Path text of the item to show; the stand-in has no path lookup.</summary>
        public void BringPathIntoView(string path) { }

        public RadTreeViewItem ContainerFromItemRecursive(object item) => FindContainer(this, item);

        private static RadTreeViewItem FindContainer(ItemsControl parent, object item)
        {
            if (parent.ItemContainerGenerator.ContainerFromItem(item) is RadTreeViewItem found)
                return found;
            foreach (var child in parent.Items)
            {
                if (parent.ItemContainerGenerator.ContainerFromItem(child) is RadTreeViewItem container
                    && FindContainer(container, item) is RadTreeViewItem deeper)
                    return deeper;
            }
            return null;
        }

        protected override DependencyObject GetContainerForItemOverride() => new RadTreeViewItem();
        protected override bool IsItemItsOwnContainerOverride(object item) => item is RadTreeViewItem;

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            ((RadTreeViewItem)element).Prepare(this, item);
        }

        internal void OnItemPrepared(RadTreeViewItem container) => ItemPrepared?.Invoke(this, new RadTreeViewItemPreparedEventArgs(container));
    }

    public class RadTreeViewItem : HeaderedItemsControl
    {
        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register(nameof(IsSelected), typeof(bool), typeof(RadTreeViewItem), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty IsExpandedProperty =
            DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(RadTreeViewItem), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty IsInEditModeProperty =
            DependencyProperty.Register(nameof(IsInEditMode), typeof(bool), typeof(RadTreeViewItem), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        private RadTreeView _owner;

        public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); set => SetValue(IsSelectedProperty, value); }
        public bool IsExpanded { get => (bool)GetValue(IsExpandedProperty); set => SetValue(IsExpandedProperty, value); }
        /// <summary>The data item this container shows.</summary>
        public object Item { get; private set; }
        public bool IsInEditMode { get => (bool)GetValue(IsInEditModeProperty); set => SetValue(IsInEditModeProperty, value); }

        public void BeginEdit() => IsInEditMode = true;
        public void CancelEdit() => IsInEditMode = false;

        internal void Prepare(RadTreeView owner, object item)
        {
            _owner = owner;
            Item = item;
            owner.OnItemPrepared(this);
        }

        protected override DependencyObject GetContainerForItemOverride() => new RadTreeViewItem();
        protected override bool IsItemItsOwnContainerOverride(object item) => item is RadTreeViewItem;

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            if (_owner != null)
                ((RadTreeViewItem)element).Prepare(_owner, item);
        }

        public static readonly DependencyProperty IsEditableProperty =
            DependencyProperty.Register(nameof(IsEditable), typeof(bool), typeof(RadTreeViewItem), new FrameworkPropertyMetadata(true));
        public bool IsEditable { get => (bool)GetValue(IsEditableProperty); set => SetValue(IsEditableProperty, value); }
    }

    public class RadTreeViewItemEditedEventArgs : RadRoutedEventArgs
    {
        public RadTreeViewItemEditedEventArgs(object newValue, object oldValue) { NewValue = newValue; OldValue = oldValue; }
        public object NewValue { get; }
        public object OldValue { get; }
    }

    public class RadTreeViewItemPreparedEventArgs : RadRoutedEventArgs
    {
        public RadTreeViewItemPreparedEventArgs(RadTreeViewItem preparedItem) { PreparedItem = preparedItem; }
        public RadTreeViewItem PreparedItem { get; }
    }
}

namespace Telerik.Windows.Controls.DragDrop
{
    public static class DragDropManager
    {
        public static readonly DependencyProperty AllowCustomDragProperty =
            DependencyProperty.RegisterAttached("AllowCustomDrag", typeof(bool), typeof(DragDropManager), new PropertyMetadata(false));

        public static bool GetAllowCustomDrag(DependencyObject element) => (bool)element.GetValue(AllowCustomDragProperty);
        public static void SetAllowCustomDrag(DependencyObject element, bool value) => element.SetValue(AllowCustomDragProperty, value);
    }
}
