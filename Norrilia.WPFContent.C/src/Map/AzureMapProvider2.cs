/*
 * Extends the Telerik Azure map provider so that, when tile caching is switched on and no cache
 * exists yet, tiles are stored in a file-system cache under a TelerikMapCache folder in the user's
 * local application data.
 */
using Telerik.Windows.Controls.Map;

namespace Norrilia.WPFContent.Map;

public class AzureMapProvider2 : Telerik.Windows.Controls.Map.AzureMapProvider
{
    public AzureMapProvider2(string subscriptionKey, AzureTileSet tileSet)
        : base(subscriptionKey, tileSet)
    {
    }

    protected override void OnIsTileCachingEnabledChanged(bool oldValue, bool newValue)
    {
        if (newValue && CacheStorage == null)
        {
            var path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
            
            // The subfolder is appended only when a local application data folder was found.
            if (!string.IsNullOrEmpty(path))
            {
                path = System.IO.Path.Combine(path, @"TelerikMapCache\");
            }

            FileSystemCache cache = new FileSystemCache2(path);
            // Cached tiles are kept for at most 15 days.
            cache.MaxExpirationTime = System.TimeSpan.FromDays(15);
            CacheStorage = cache;
        }
    }
}
