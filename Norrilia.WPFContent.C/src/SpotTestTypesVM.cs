using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using LORDATIX;
using Norrilia.Common;

namespace Norrilia.WPFContent;

/// <summary>
/// The options page of spot test type sets: a working copy of the user's sets shown as a tree (set, then its
/// types), XML import and export of all or the selected set, and UpdateModel to write the copy back.
/// </summary>
public class SpotTestTypesVM : ObservableObject
{
    private readonly SpotTestTypeManager _model;
    private TreeNodeVMBase? _selectedNode;
    private bool _changed;

    /// <summary>The edited copy; the model changes only in UpdateModel.</summary>
    public SpotTestTypeManager Working { get; } = new SpotTestTypeManager();

    public ObservableCollection<TreeNodeVMBase> Nodes { get; } = new ObservableCollection<TreeNodeVMBase>();

    public TreeNodeVMBase? SelectedNode
    {
        get => _selectedNode;
        set
        {
            if (SetProperty(ref _selectedNode, value))
                SelectedCollectionVM = SelectedCollection == null ? null : new SpotTestTypeCollectionVM(SelectedCollection);
        }
    }

    private SpotTestTypeCollectionVM? _selectedCollectionVM;

    /// <summary>Name and comments of the selected set (edited on the working copy).</summary>
    public SpotTestTypeCollectionVM? SelectedCollectionVM
    {
        get => _selectedCollectionVM;
        private set
        {
            if (_selectedCollectionVM != null) _selectedCollectionVM.PropertyChanged -= CollectionEdited;
            SetProperty(ref _selectedCollectionVM, value);
            if (value != null) value.PropertyChanged += CollectionEdited;
        }
    }

    private void CollectionEdited(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (SelectedNode?.Data is SpotTestTypeCollection) SelectedNode.Text = SelectedCollection!.Name;
        Changed = true;
    }

    /// <summary>True once the working copy differs from the model by an import.</summary>
    public bool Changed
    {
        get => _changed;
        private set => SetProperty(ref _changed, value);
    }

    public SpotTestTypesVM(SpotTestTypeManager aModel)
    {
        _model = aModel;
        Working.SyncFrom(aModel);
        BuildNodes();
    }

    /// <summary>The set of the selected node (a set node or one of its types).</summary>
    public SpotTestTypeCollection? SelectedCollection
        => (SelectedNode?.Data as SpotTestTypeCollection) ?? (SelectedNode?.Parent?.Data as SpotTestTypeCollection);

    /// <summary>
    /// Reads a file written by ExportAll/ExportSelected; a set with a known key replaces that set, the others are added.
    /// </summary>
    public void Import_Execute(string asFile)
    {
        foreach (var loSet in Read(asFile))
        {
            if (Working.TryGetValue(loSet.Key, out var loExisting))
                loExisting.SyncFrom(loSet);
            else
                Working.Add(loSet.DeepCopy(false));
        }
        if (string.IsNullOrEmpty(Working.DefaultKey) || !Working.Contains(Working.DefaultKey))
            Working.DefaultKey = Working.FirstOrDefault()?.Key;
        BuildNodes();
        Changed = true;
    }

    public void ExportAll_Execute(string asFile) => Write(Working, asFile);

    public void ExportSelected_Execute(string asFile)
    {
        var loSet = SelectedCollection;
        if (loSet == null)
            return;
        var loOne = new SpotTestTypeManager { DefaultKey = loSet.Key };
        loOne.Add(loSet.DeepCopy(false));
        Write(loOne, asFile);
    }

    public void UpdateModel()
    {
        _model.SyncFrom(Working);
        Changed = false;
    }

    internal static void Write(SpotTestTypeManager aoManager, string asFile)
    {
        using var loStream = File.Create(asFile);
        new XmlSerializer(typeof(SpotTestTypeManager)).Serialize(loStream, aoManager);
    }

    internal static SpotTestTypeManager Read(string asFile)
    {
        using var loStream = File.OpenRead(asFile);
        using var loReader = XmlReader.Create(loStream);
        return (SpotTestTypeManager)new XmlSerializer(typeof(SpotTestTypeManager)).Deserialize(loReader);
    }

    private void BuildNodes()
    {
        Nodes.Clear();
        foreach (var loSet in Working)
        {
            var loNode = new TreeNodeVMBase { Text = loSet.Name, Key = loSet.Key, Data = loSet, Expanded = loSet.Key == Working.DefaultKey };
            foreach (var loType in loSet.Items)
                loNode.Children.Add(new TreeNodeVMBase(loNode) { Text = loType.Name, Key = loType.Key, Data = loType });
            Nodes.Add(loNode);
        }
    }
}
