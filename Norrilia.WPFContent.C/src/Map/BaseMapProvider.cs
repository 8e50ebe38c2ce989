namespace Norrilia.WPFContent.Map;

using System;
using Telerik.Windows.Controls.Map;

//Can be used by multiple providers!
public class BaseMapProvider : TiledProvider
{
    /// <summary>
    /// The Spatial reference for this provider
    /// </summary>
    public override ISpatialReference? SpatialReference => new MercatorProjection();

    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="source">Map source for this provider.</param>
    public BaseMapProvider(TiledMapSource source)
    {
        // Registering a second source with the same UniqueId throws, because the key already
        // exists.
        MapSources.Add(source.UniqueId, source);

        var lsCachedFilePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);

        if (!string.IsNullOrEmpty(lsCachedFilePath))
            lsCachedFilePath += "\\";
        // Tiles are cached on disk under the local application data folder, so they are reused
        // across sessions.
        CacheStorage = new FileSystemCache2(lsCachedFilePath + "PrisaviaGroup");
        IsTileCachingEnabled = true;
    }

}
