// Stand-in for Telerik UI for WPF, map providers (Telerik.Windows.Controls.Map): providers, tiled
// sources, the file cache and projections the callers derive from or create. Compile-only: nothing
// fetches tiles.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;

namespace Telerik.Windows.Controls.Map
{
    public interface ISpatialReference { }

    public class MercatorProjection : ISpatialReference { }

    public class EPSG900913Projection : MercatorProjection { }

    public abstract class MapProviderBase : DependencyObject, IDisposable
    {
        /// <summary>Keys of the map sources this provider offers.</summary>
        public virtual ReadOnlyCollection<string> SupportedSources => new ReadOnlyCollection<string>(new string[0]);
        public virtual ISpatialReference SpatialReference => null;

        public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
        protected virtual void Dispose(bool disposing) { }
    }

    /// <summary>A provider with no background, drawn in the projection given.</summary>
    public class EmptyProvider : MapProviderBase
    {
        public ISpatialReference Projection { get; set; }
        public override ISpatialReference SpatialReference => Projection;
    }

    public class TiledProvider : MapProviderBase
    {
        private bool _isTileCachingEnabled;

        public Dictionary<string, TiledMapSource> MapSources { get; } = new Dictionary<string, TiledMapSource>();
        public ICacheStorage CacheStorage { get; set; }
        public override ReadOnlyCollection<string> SupportedSources => new ReadOnlyCollection<string>(MapSources.Keys.ToList());
        public override ISpatialReference SpatialReference => new MercatorProjection();

        public bool IsTileCachingEnabled
        {
            get => _isTileCachingEnabled;
            set
            {
                var old = _isTileCachingEnabled;
                _isTileCachingEnabled = value;
                if (old != value)
                    OnIsTileCachingEnabledChanged(old, value);
            }
        }

        protected virtual void OnIsTileCachingEnabledChanged(bool oldValue, bool newValue) { }

        protected override void Dispose(bool disposing)
        {
            MapSources.Clear();
            base.Dispose(disposing);
        }
    }

    public enum AzureTileSet { Road, Imagery }

    public class AzureMapProvider : TiledProvider
    {
        /// <summary>
        /// Adds no map source, so MapSources and SupportedSources stay empty in this stub and the
        /// subscription key and tile set are only stored, unlike Telerik, whose Azure provider
        /// registers the tile source it serves for the chosen set.
        /// </summary>
        public AzureMapProvider(string subscriptionKey, AzureTileSet tileSet) { SubscriptionKey = subscriptionKey; TileSet = tileSet; }
        public string SubscriptionKey { get; }
        public AzureTileSet TileSet { get; }
    }

    public enum MapMode { Road, Aerial }

    public class BingRestMapProvider : TiledProvider
    {
        public BingRestMapProvider(MapMode mode, bool labelVisible, string applicationId, bool useSession)
        {
            // Only stores the arguments and registers no map source, so MapSources stays empty in
            // this stub, unlike Telerik, whose Bing REST provider sets up the sources for the
            // given mode and labels.
            Mode = mode; LabelVisible = labelVisible; ApplicationId = applicationId; UseSession = useSession;
        }
        public MapMode Mode { get; }
        public bool LabelVisible { get; }
        public string ApplicationId { get; }
        public bool UseSession { get; }
    }

    /// <summary>A source of square tiles; levels count as in deep zoom (a whole-world tile is level log2(tile width)).</summary>
    public class TiledMapSource
    {
        protected TiledMapSource(int minZoomLevel, int maxZoomLevel, int tileWidth, int tileHeight)
        {
            MinZoomLevel = minZoomLevel; MaxZoomLevel = maxZoomLevel; TileWidth = tileWidth; TileHeight = tileHeight;
        }

        public event EventHandler InitializeCompleted;

        public int MinZoomLevel { get; }
        public int MaxZoomLevel { get; }
        public int TileWidth { get; }
        public int TileHeight { get; }
        public string UniqueId { get; set; }
        public bool IsTileCachingEnabled { get; set; }
        public double Opacity { get; set; } = 1;

        public virtual void Initialize() => RaiseInitializeCompleted();

        protected void RaiseInitializeCompleted() => InitializeCompleted?.Invoke(this, EventArgs.Empty);

        protected int ConvertTileToZoomLevel(int tileLevel) => tileLevel - (int)Math.Round(Math.Log(TileWidth, 2));

        protected virtual Uri GetTile(int tileLevel, int tilePositionX, int tilePositionY) => null;

        protected virtual Stream GetCachedTile(int tileLevel, int tilePositionX, int tilePositionY) => null;
    }

    public interface ICacheStorage
    {
        Stream Load(string fileName);
        void Save(string fileName, byte[] data);
    }

    /// <summary>Tiles kept as files in one folder; a file older than MaxExpirationTime counts as missing.</summary>
    public class FileSystemCache : ICacheStorage
    {
        public FileSystemCache() : this(Path.Combine(Path.GetTempPath(), "MapCache")) { }
        public FileSystemCache(string cachePath) { CachePath = cachePath; }

        public string CachePath { get; }
        public TimeSpan MaxExpirationTime { get; set; } = TimeSpan.MaxValue;

        public Stream Load(string fileName)
        {
            var path = GetFullFilePath(fileName);
            if (!File.Exists(path) || DateTime.UtcNow - File.GetLastWriteTimeUtc(path) > MaxExpirationTime)
                return null;
            return OpenCacheStream(fileName);
        }

        public void Save(string fileName, byte[] data)
        {
            Directory.CreateDirectory(CachePath);
            File.WriteAllBytes(GetFullFilePath(fileName), data);
        }

        protected virtual Stream OpenCacheStream(string fileName) => File.OpenRead(GetFullFilePath(fileName));

        protected string GetFullFilePath(string fileName) => Path.Combine(CachePath, fileName);
    }
}
