/*
 * Turns a chosen Azure Maps style into the list of map providers to display. The caller sets the
 * key, the provider type and the spatial-reference flag, then calls Build. Build creates one
 * provider per tile layer and returns them as a read-only collection. The two combined imagery
 * styles yield two providers, an imagery base followed by an overlay. None, or any value outside
 * the listed members, yields a single empty provider whose projection is chosen by the flag.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Telerik.Windows.Controls.Map;

namespace Norrilia.WPFContent.Map
{
    public enum AzureMapProviderType
    {
        None = 0,
        AzureBaseRoad = 1,
        AzureBaseDarkGrey = 2,
        AzureAerial = 3,
        AzureImageryBaseLabelsRoad = 4,
        AzureImageryBaseHybridRoad = 5
    }

    public class ProviderBuilder
    {
        /// <summary>
        /// Passed unchanged to every Azure tile source that Build creates.
        /// </summary>
        public string AzureMapsKey { get; set; }

        /// <summary>
        /// Read only when ProviderType falls to the default case.
        /// </summary>
        public bool IsKnownSpatialReference { get; set; }

        public AzureMapProviderType ProviderType { get; set; }

        public ReadOnlyCollection<MapProviderBase> Build()
        {
            TiledMapSource currentSource;
            var result = new List<MapProviderBase>();
            switch (this.ProviderType)
            {
                case AzureMapProviderType.AzureBaseRoad:
                    currentSource = new AzureMapCustomSource("microsoft.base.road", 22, AzureMapsKey);
                    result.Add(new BaseMapProvider(currentSource));
                    break;
                case AzureMapProviderType.AzureBaseDarkGrey:
                    currentSource = new AzureMapCustomSource("microsoft.base.darkgrey", 22, AzureMapsKey);
                    result.Add(new BaseMapProvider(currentSource));
                    break;
                case AzureMapProviderType.AzureAerial:
                    currentSource = new AzureMapCustomSource("microsoft.imagery", 19, AzureMapsKey);
                    result.Add(new BaseMapProvider(currentSource));
                    break;
                // Two layers go into the list: imagery first, then road labels, in that order.
                case AzureMapProviderType.AzureImageryBaseLabelsRoad:
                    currentSource = new AzureMapCustomSource("microsoft.imagery", 19, AzureMapsKey);
                    result.Add(new BaseMapProvider(currentSource));
                    currentSource = new AzureMapCustomSource("microsoft.base.labels.road", 22, AzureMapsKey);
                    result.Add(new BaseMapProvider(currentSource));
                    break;
                case AzureMapProviderType.AzureImageryBaseHybridRoad:
                    currentSource = new AzureMapCustomSource("microsoft.imagery", 19, AzureMapsKey);
                    result.Add(new BaseMapProvider(currentSource));
                    currentSource = new AzureMapCustomSource("microsoft.base.hybrid.road", 22, AzureMapsKey);
                    // The hybrid road overlay is set to 0.7 opacity, so the imagery beneath it
                    // stays partly visible.
                    currentSource.Opacity = 0.7;
                    result.Add(new BaseMapProvider(currentSource));
                    break;
                // Reached for None and for any value outside the listed members, such as
                // (AzureMapProviderType)9, and no tile source is created here.
                default:
                    var emptyProvider = new EmptyProvider();
                    if (this.IsKnownSpatialReference)
                    {
                        emptyProvider.Projection = new MercatorProjection();
                    }
                    else
                    {
                        emptyProvider.Projection = new EPSG900913Projection();
                    }
                    result.Add(emptyProvider);
                    break;
            }           

            // Wrapping the list keeps callers from adding or removing providers after Build
            // returns.
            return new ReadOnlyCollection<MapProviderBase>(result);
        }
    }
}
