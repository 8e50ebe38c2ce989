// Stand-in for DevExpress.XtraBars (DevExpress WinForms bars): bar items with ItemClick, shortcuts,
// item links and PopupMenu (shown as a WinForms ContextMenuStrip), as far as the program uses them.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraBars.Ribbon;

namespace DevExpress.XtraBars
{
    public enum BarButtonStyle { Default, DropDown, Check, CheckDropDown }
    public enum BarItemVisibility { Always, Never, OnlyInCustomizing, OnlyInRuntime }

    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarItem item, BarItemLink link) { Item = item; Link = link; }
        public BarItem Item { get; }
        public BarItemLink Link { get; }
    }

    /// <summary>Tells every ribbon and status bar to redraw after a bar item, link or group changed.</summary>
    internal static class BarChanges
    {
        internal static event EventHandler Changed;
        internal static void Raise() => Changed?.Invoke(null, EventArgs.Empty);
    }

    /// <summary>A list that asks the bars to redraw when it changes.</summary>
    public class BarList<T> : Collection<T>
    {
        protected override void InsertItem(int index, T item) { base.InsertItem(index, item); BarChanges.Raise(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); BarChanges.Raise(); }
        protected override void SetItem(int index, T item) { base.SetItem(index, item); BarChanges.Raise(); }
        protected override void ClearItems() { base.ClearItems(); BarChanges.Raise(); }
        public void AddRange(T[] items) { foreach (var i in items) Add(i); }
    }

    public class BarShortcut
    {
        public BarShortcut(Shortcut shortcut) : this((Keys)shortcut) { }
        public BarShortcut(Keys key) { Key = key; }
        public Keys Key { get; }
        public bool IsExist => Key != Keys.None;
        public override string ToString() => IsExist ? new KeysConverter().ConvertToString(Key) : string.Empty;
    }

    public class BarManager : Component
    {
        public Form Form { get; set; }
        public BarList<BarItem> Items { get; } = new BarList<BarItem>();
    }

    public class BarItemLink
    {
        internal BarItemLink(BarItem item) { Item = item; }
        public BarItem Item { get; }
        public string Caption => Item.Caption;
        public bool BeginGroup { get; set; }
    }

    public class BarItemLinkCollection : BarList<BarItemLink>
    {
        public BarItemLink Add(BarItem item) => Add(item, false);
        public BarItemLink Add(BarItem item, bool beginGroup)
        {
            var link = new BarItemLink(item) { BeginGroup = beginGroup };
            Add(link);
            return link;
        }
        public void Remove(BarItem item) { foreach (var l in this.Where(l => l.Item == item).ToList()) Remove(l); }
    }

    /// <summary>A command shown by ribbons, status bars and popup menus.</summary>
    public class BarItem : Component
    {
        string caption = string.Empty, hint;
        bool enabled = true;
        Image glyph, largeGlyph;
        int largeWidth;
        RibbonItemStyles ribbonStyle;
        BarItemVisibility visibility;

        public event ItemClickEventHandler ItemClick;

        static void Set<T>(ref T field, T value) { field = value; BarChanges.Raise(); }
        public string Caption { get => caption; set => Set(ref caption, value ?? string.Empty); }
        public string Hint { get => hint; set => Set(ref hint, value); }
        public bool Enabled { get => enabled; set => Set(ref enabled, value); }
        public Image Glyph { get => glyph; set => Set(ref glyph, value); }
        public Image LargeGlyph { get => largeGlyph; set => Set(ref largeGlyph, value); }
        public int LargeWidth { get => largeWidth; set => Set(ref largeWidth, value); }
        public RibbonItemStyles RibbonStyle { get => ribbonStyle; set => Set(ref ribbonStyle, value); }
        public BarItemVisibility Visibility { get => visibility; set => Set(ref visibility, value); }
        public BarShortcut ItemShortcut { get; set; }
        public bool CausesValidation { get; set; }
        public string Name { get; set; }
        public object Tag { get; set; }
        internal bool IsVisible => Visibility == BarItemVisibility.Always || Visibility == BarItemVisibility.OnlyInRuntime;

        /// <summary>Raises ItemClick as a click on the item does.</summary>
        public void PerformClick() => OnClick(null);

        internal virtual void OnClick(BarItemLink link)
        {
            if (!Enabled) return;
            ItemClick?.Invoke(this, new ItemClickEventArgs(this, link));
        }

        /// <summary>The popup a click opens instead of (or besides) ItemClick; null for a plain button.</summary>
        internal virtual PopupControl DropDown => null;
        internal virtual bool DropsOnClick => false;
    }

    public class BarButtonItem : BarItem
    {
        public BarButtonItem() { }
        public BarButtonItem(BarManager manager, string caption) { Caption = caption; manager?.Items.Add(this); }
        public BarButtonStyle ButtonStyle { get; set; }
        public bool ActAsDropDown { get; set; }
        public PopupControl DropDownControl { get; set; }
        public bool Down { get; set; }
        internal override PopupControl DropDown =>
            ButtonStyle == BarButtonStyle.DropDown || ButtonStyle == BarButtonStyle.CheckDropDown ? DropDownControl : null;
        internal override bool DropsOnClick => DropDown != null && ActAsDropDown;
        internal override void OnClick(BarItemLink link)
        {
            if (Enabled && ButtonStyle == BarButtonStyle.Check) { Down = !Down; BarChanges.Raise(); }
            base.OnClick(link);
        }
    }

    public class BarCheckItem : BarItem
    {
        bool isChecked;
        public event ItemClickEventHandler CheckedChanged;
        public bool Checked
        {
            get => isChecked;
            set
            {
                if (isChecked == value) return;
                isChecked = value;
                BarChanges.Raise();
                CheckedChanged?.Invoke(this, new ItemClickEventArgs(this, null));
            }
        }
        internal override void OnClick(BarItemLink link)
        {
            if (!Enabled) return;
            Checked = !Checked;
            base.OnClick(link);
        }
    }

    public class BarStaticItem : BarItem { }

    /// <summary>A menu button whose click opens the menu of its own links.</summary>
    public class BarSubItem : BarItem
    {
        readonly PopupMenu menu = new PopupMenu();
        public BarItemLinkCollection ItemLinks => menu.ItemLinks;
        public BarItemLink AddItem(BarItem item) => menu.AddItem(item);
        public void AddItems(BarItem[] items) { foreach (var i in items) AddItem(i); }
        internal override PopupControl DropDown => menu;
        internal override bool DropsOnClick => true;
    }

    /// <summary>Something a drop-down button can open.</summary>
    public abstract class PopupControl : Component
    {
        public BarManager Manager { get; set; }
        public abstract void ShowPopup(Point screenPoint);
    }

    /// <summary>A context menu of bar items, shown as a WinForms ContextMenuStrip built when it opens.</summary>
    public class PopupMenu : PopupControl
    {
        ContextMenuStrip strip;
        public PopupMenu() { }
        public PopupMenu(IContainer container) { container?.Add(this); }
        public event CancelEventHandler BeforePopup;
        public event EventHandler CloseUp;
        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
        public bool Visible => strip != null && strip.Visible;
        public BarItemLink AddItem(BarItem item) => ItemLinks.Add(item);
        public void AddItems(BarItem[] items) { foreach (var i in items) AddItem(i); }
        public void ClearLinks() => ItemLinks.Clear();

        public override void ShowPopup(Point screenPoint)
        {
            var e = new CancelEventArgs();
            BeforePopup?.Invoke(this, e);
            if (e.Cancel) return;
            if (strip == null)
            {
                strip = new ContextMenuStrip();
                strip.Closed += (s, a) => CloseUp?.Invoke(this, EventArgs.Empty);
            }
            strip.Items.Clear();
            Fill(strip.Items, ItemLinks);
            if (strip.Items.Count > 0) strip.Show(screenPoint);
        }

        public void ShowPopup(BarManager manager, Point screenPoint) { Manager = manager; ShowPopup(screenPoint); }
        public void HidePopup() => strip?.Close();

        static void Fill(ToolStripItemCollection target, BarItemLinkCollection links)
        {
            foreach (var link in links.Where(l => l.Item.IsVisible))
            {
                if (link.BeginGroup && target.Count > 0) target.Add(new ToolStripSeparator());
                var item = link.Item;
                var mi = new ToolStripMenuItem(item.Caption, item.Glyph) { Enabled = item.Enabled, ToolTipText = item.Hint };
                if (item is BarCheckItem c) mi.Checked = c.Checked;
                // ShortcutKeyDisplayString only prints the key text and registers no shortcut, so
                // pressing the keys does not click this item through the menu. In DevExpress,
                // ItemShortcut does fire the item.
                if (item.ItemShortcut != null && item.ItemShortcut.IsExist) mi.ShortcutKeyDisplayString = item.ItemShortcut.ToString();
                if (item is BarSubItem sub) Fill(mi.DropDownItems, sub.ItemLinks);
                else mi.Click += (s, a) => item.OnClick(link);
                target.Add(mi);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) strip?.Dispose();
            base.Dispose(disposing);
        }
    }
}
