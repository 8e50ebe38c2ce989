/*
 * Serves 256-pixel map tiles for one tile set from a web tile service. The zoom range runs from 1
 * to maxZoomLevel, and Initialize completes at once. GetTile builds each tile's request address
 * from the set, zoom, x, y and key.
 */
namespace Norrilia.WPFContent.Map;

using System;
using Telerik.Windows.Controls.Map;

public class AzureMapCustomSource: TiledMapSource
{
    private readonly string _tileSet;
    private readonly string _subscriptionKey;

    public AzureMapCustomSource(string tileSet, int maxZoomLevel, string subscriptionKey) : base(1, maxZoomLevel, 256, 256)
    {
        _tileSet = tileSet;
        _subscriptionKey = subscriptionKey;
        // The providers in this document register the source under this value.
        UniqueId = tileSet;
    }

    public override void Initialize()
    {
        RaiseInitializeCompleted();
    }

    protected override Uri GetTile(int tileLevel, int tilePositionX, int tilePositionY)
    {
        int zoom = ConvertTileToZoomLevel(tileLevel);
        return new Uri($"https://atlas.microsoft.com/map/tile?api-version=2022-08-01&tilesetId={_tileSet}&zoom={zoom}&x={tilePositionX}&y={tilePositionY}&subscription-key={_subscriptionKey}");
    }

}
