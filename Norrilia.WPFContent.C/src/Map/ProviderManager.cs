/*
 * Wraps map providers as selectable entries that each carry a key, a display name returned by
 * ToString, and an IsChecked flag that raises change notifications. CreateProvider builds a new
 * Telerik provider on each call. The Azure entry takes its key from its tile set, and the empty
 * entry picks its projection from a flag.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using Telerik.Windows.Controls.Map;

namespace Norrilia.WPFContent.Map;

public abstract class ProviderManager : ObservableObject
{
	public string Key { get; protected set; } = "";

	public string Name { get; protected set; } = "";

	private bool _isChecked;
	public bool IsChecked
	{
		get => _isChecked;
		set => SetProperty(ref _isChecked, value);
	}

	public override string ToString()
	{
		return Name;
	}

	public abstract MapProviderBase CreateProvider();
}

public class ProviderManagerAzure : ProviderManager
{
	private const string _mapKey = "";

	public AzureTileSet TileSet { get; }

	public ProviderManagerAzure(AzureTileSet tileSet, string name)
	{
		Key = tileSet.ToString();
		Name = name;
		TileSet = tileSet;
	}

	public override MapProviderBase CreateProvider()
	{
		// Turning caching on here lets the AzureMapProvider2 override attach its file-system tile
		// cache.
		return new AzureMapProvider2(_mapKey, TileSet) { IsTileCachingEnabled = true };
	}
}

public class ProviderManagerEmpty : ProviderManager
{
	private bool IsKnownSRS { get; }

	public ProviderManagerEmpty(string name, bool isKnownSrs)
	{
		IsKnownSRS = isKnownSrs;
		Key = "";
		Name = name;
	}

	public override MapProviderBase CreateProvider()
	{
		var provider = new EmptyProvider();
		if (IsKnownSRS)
		{
			provider.Projection = new MercatorProjection();
		}
		else
		{
			provider.Projection = new EPSG900913Projection();
		}

		return provider;
	}
}
