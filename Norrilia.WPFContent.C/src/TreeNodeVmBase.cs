namespace Norrilia.WPFContent;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using LORDATIX;
using LORDATIX.Collections;

/// <summary>
/// Base view model for a tree control. Has basic support for checkboxes; ie, a set of parallel selections to the primary IsSelected.
/// </summary>
public class TreeNodeVMBase : ObservableObject, IComparable<TreeNodeVMBase>
{
    public bool EditRequested { get; set; }

    private string? mText;
    public string? Text
    {
        get => mText;
        // Setting the text ends any edit in progress, but only when the value actually changes;
        // assigning the same text leaves edit mode as it is.
        set
        {
            if (SetProperty(ref mText, value) && IsInEditMode)
                IsInEditMode = false;
        }
    }


   private bool mIsInEditMode;
   public bool IsInEditMode
   {
      get => mIsInEditMode;
      set => SetProperty(ref mIsInEditMode, value);
   }

   private bool mIsSelected;
   public bool IsSelected
   {
       get => mIsSelected;
       set => SetProperty(ref mIsSelected, value);
   }

   /// <summary>
   /// Represents an additional set of selections; these can all be checked separately from the main selection (IsSelected).
   /// </summary>
   private bool? mIsChecked = false;
   public bool? IsChecked
   {
      get => mIsChecked;
      set
      {
         // If the new value is NOT the same as the old value, do a deep change; ie, change this and all nested items
         if (!Equals(mIsChecked, value))
         {
            mIsChecked = value;
            // Children are updated before this node raises its change, so a listener on this node
            // sees the subtree already in its new state.
            UpdateChildrenChecked();
            RaisePropertyChanged(nameof(IsChecked));
         }
      }
   }

   private bool mCheckboxIsEnabled;
   public bool CheckboxIsEnabled
   {
      get => mCheckboxIsEnabled;
      set => SetProperty(ref mCheckboxIsEnabled, value);
   }

   private Visibility mCheckboxVisibility = Visibility.Collapsed;
   public Visibility CheckboxVisibility
   {
      get => mCheckboxVisibility;
      set => SetProperty(ref mCheckboxVisibility, value);
   }

    private bool mExpanded = true;

    public bool Expanded
    {
        get => mExpanded;
        set => SetProperty(ref mExpanded, value);
    }

    private bool mSortRequested;
    public bool SortRequested
    {
        get => mSortRequested;
        set => SetProperty(ref mSortRequested, value);
    }

    /// <summary>
    /// Allows for a business object to be associated with the view model
    /// </summary>
    public object? Data { get; set; }

    /// <summary>
    /// Allows for business objects to be linked by,say, a database id key tag
    /// </summary>
    public string? Key { get; set; }

    public ObservableItemCollection<TreeNodeVMBase> Children { get; }

    /// <summary>
    /// A container of context menu items that users can elect to apply to the node. Can be custom created when the class is constructed.
    /// You can start by adding the built in set, such as new, delete, and rename.
    /// Next you attach a CommandParameter that points to 'this'. The command should be recognized, and a context menu will pop up when the user right clicks
    /// </summary>
    public ObservableCollection<MenuItemVM> ItemCommands { get; }

    /// <summary>
    /// If the user can make changes to the Text, the ItemCommands should contain a MenuItemCommand.Rename, with CommandParameter 'this'
    /// </summary>
    public bool IsEditable { get; set; }

    public TreeNodeVMBase? Parent { get; }

    /// <summary>
    /// If the user should be able to remove the tree node, the ItemCommands should contain a MenuItemCommand.Delete, with CommandParameter 'this'
    /// </summary>
    public bool IsDeletable { get; set; }

    /// <summary>
    /// Ignore modification events; this is normally set by the view model when it's changing internal values
    /// </summary>
    private bool IgnoreEvents { get; set; }

    public TreeNodeVMBase()
    {
        Children = new ObservableItemCollection<TreeNodeVMBase>();
        ItemCommands = new ObservableCollection<MenuItemVM>();
        // Subscribing here means children added at any later time are tracked for check-state
        // roll-up; a Reset action does not go through the add and remove branches below.
        Children.CollectionChanged += ChildrenCollectionChangedHandler;
    }

    public TreeNodeVMBase(TreeNodeVMBase aoParent) : this()
    {
        Parent = aoParent;
    }

    private void ChildrenCollectionChangedHandler(object? sender, NotifyCollectionChangedEventArgs e)
    {
        if (e.Action == NotifyCollectionChangedAction.Add)
        {
            foreach (TreeNodeVMBase child in e.NewItems!)
                child.PropertyChanged += ChildPropertyChangedHandler;
        }
        else if (e.Action == NotifyCollectionChangedAction.Remove)
        {
            foreach (TreeNodeVMBase child in e.OldItems!)
                child.PropertyChanged -= ChildPropertyChangedHandler;
        }

        // Recomputed after every collection change, including moves and resets, so the parent's
        // tri-state stays consistent with its current children.
        UpdateCheckState();
    }

    private void ChildPropertyChangedHandler(object? sender, PropertyChangedEventArgs e)
    {
        // Set while this node pushes its own value down, so the children's change notices do not
        // recompute and overwrite the parent halfway through the cascade.
        if (!IgnoreEvents)
        {
            if (e.PropertyName == nameof(IsChecked))
                UpdateCheckState();
        }
    }

    public int CompareTo(TreeNodeVMBase other)
    {
        // Ordinal comparison, so uppercase sorts before lowercase and the order ignores culture; a
        // null Text sorts first.
        return string.Compare(Text, other.Text, StringComparison.Ordinal);
    }

    public string? GetPath()
    {
        var path = Text;
        // Builds the path root-first with backslashes; for example "Root", "A", "B" gives
        // "Root\A\B". A null Text on any level contributes an empty segment.
        for (var p = Parent; p != null; p = p.Parent)
            path = p.Text + "\\" + path;
        return path;
    }

    /// <summary>
    /// Do a depth-first search for a specified node
    /// </summary>
    /// <param name="asKey">key to find</param>
    /// <returns></returns>
    public virtual TreeNodeVMBase? Find(string asKey)
    {
        TreeNodeVMBase? loResult = null;
        // The first match in pre-order wins, so with duplicate keys the node closest to the top
        // along the earliest branch is returned.
        if (Key == asKey)
            loResult = this;
        else
        {
            foreach (var child in Children)
            {
                loResult = child.Find(asKey);
                if (loResult != null)
                    break;
            }
        }
        return loResult;
    }

    /// <summary>
    /// Moves a single item to its sorted position and assumes the other children are already in
    /// order; with duplicate texts IndexOf returns the first equal slot.
    /// </summary>
    public void Sort(TreeNodeVMBase aoItem)
    {
        var idx = 0;
        var newIdx = 0;
        var list = new List<string>(Children.Count);
        for (var i = 0; i < Children.Count; ++i)
        {
            list.Add(Children[i].Text!);
            if (aoItem == Children[i])
                idx = i;
        }

        list.Sort();
        newIdx = list.IndexOf(aoItem.Text!);
        Children.Move(idx, newIdx);
    }

    private void UpdateChildrenChecked()
    {
        // Cascading only happens from a visible checkbox, and only into children whose checkbox is
        // also visible.
        if (CheckboxVisibility != Visibility.Visible)
            return;
        IgnoreEvents = true;
        foreach (var child in Children)
        {
            if (child.CheckboxVisibility == Visibility.Visible)
            {
                // Indeterminate is never pushed down; a null parent value leaves the children's
                // individual states untouched.
                if (IsChecked != null)
                    child.IsChecked = IsChecked;
            }
        }
        IgnoreEvents = false;
    }

    private void UpdateCheckState()
    {
        // Nodes that are hidden, disabled or have no children keep whatever check state was set
        // directly on them.
        if (CheckboxVisibility != Visibility.Visible || !CheckboxIsEnabled || Children.Count == 0)
            return;
        var checkBoxedChildren = Children.Where(item => item.CheckboxVisibility == Visibility.Visible);
        IgnoreEvents = true;
        // If no child has a visible checkbox the parent's state stays unchanged rather than being
        // reset.
        if (checkBoxedChildren.Any())
        {
            // Setting IsChecked here cascades back down, but only with true or false, which all
            // children already hold, so nothing else changes.
            if (checkBoxedChildren.All(item => item.IsChecked.Equals(true)))
                IsChecked = true;
            else if (checkBoxedChildren.All(item => item.IsChecked.Equals(false)))
                IsChecked = false;
            else
                IsChecked = null;
        }
        IgnoreEvents = false;
    }
}
