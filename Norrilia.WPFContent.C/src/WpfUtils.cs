/*
 * Static WPF helpers: a colour list that is built once and then cached, theme loading, a save-file
 * prompt and coordinate conversion. It also converts bitmaps and colour names and writes tables as
 * tab-separated text. The only shared state is the cached colour list, and AskFileSaveName both
 * reads and updates Workspace.DialogPath.
 */
namespace Norrilia.WPFContent;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Ookii.Dialogs.Wpf;
using Telerik.Windows.Controls.Map;
using Norrilia.Common;
using Norrilia.Languages;

public static class WpfUtils
{
   // Made on first use, so that the class's plain helpers (SaveDataTableToStream) work where WPF's
   // colours cannot load (the WinForms chart toolbars under Mono).
   public static IReadOnlyCollection<ColorVM> AllColors => _allColors ??= GetAllColors();
   /// <summary>
   /// Stays null until AllColors is first read; later reads return the same list.
   /// </summary>
   private static IReadOnlyCollection<ColorVM> _allColors;

   private static List<ColorVM> GetAllColors()
   {
      // Reads the static Brushes properties and keeps only the SolidColorBrush ones; each one
      // becomes one colour entry.
      var props = (from p in typeof(Brushes).GetProperties() where p.PropertyType == typeof(SolidColorBrush) select p).ToArray();
      var items = new List<ColorVM>(props.Length);
      foreach (var prop in props)
      {
         // Puts a space between a lowercase letter and the capital after it, so "AliceBlue"
         // becomes "Alice Blue".
         var name = Regex.Replace(prop.Name, "([a-z](?=[A-Z]))", "$1 ");
         // In WPF, Aqua and Fuchsia have the same values as Cyan and Magenta, so dropping them
         // avoids duplicate entries; Transparent shows no colour.
         if (name is "Aqua" or "Fuchsia" or "Transparent")
            continue;
         // The properties are static, so they are read with a null target.
         var brush = (SolidColorBrush)prop.GetValue(null)!;
         items.Add(new ColorVM(brush, name));
      }

      // The list order comes from this comparer, not from the property names.
      items.Sort(new ColorViewModelHsbComparer());

      return items;
   }

    /// <summary>
    /// Loads six XAML dictionaries from the component assembly and appends them in order; if a key
    /// appears in more than one merged dictionary, the one added later wins.
    /// </summary>
    public static void LoadResources(Application aoApplication)
    {
        // Help from https://www.telerik.com/forums/how-to-correctly-apply-themes-wpf
        // and https://docs.telerik.com/devtools/wpf/getting-started/theming-introduction
        var loResource = (ResourceDictionary)Application.LoadComponent(new Uri("Norrilia.WPF.C;component/Themes/Telerik.Windows.Controls.Chart.xaml", UriKind.Relative));
        aoApplication.Resources.MergedDictionaries.Add(loResource);

        loResource = (ResourceDictionary)Application.LoadComponent(new Uri("Norrilia.WPF.C;component/Themes/Telerik.Windows.Controls.xaml", UriKind.Relative));
        aoApplication.Resources.MergedDictionaries.Add(loResource);

        loResource = (ResourceDictionary)Application.LoadComponent(new Uri("Norrilia.WPF.C;component/Themes/Telerik.Windows.Controls.DataVisualization.xaml", UriKind.Relative));
        aoApplication.Resources.MergedDictionaries.Add(loResource);

        loResource = (ResourceDictionary)Application.LoadComponent(new Uri("Norrilia.WPF.C;component/Themes/Telerik.Windows.Controls.Input.xaml", UriKind.Relative));
        aoApplication.Resources.MergedDictionaries.Add(loResource);

        loResource = (ResourceDictionary)Application.LoadComponent(new Uri("Norrilia.WPF.C;component/Themes/Telerik.Windows.Controls.Navigation.xaml", UriKind.Relative));
        aoApplication.Resources.MergedDictionaries.Add(loResource);

        loResource = (ResourceDictionary)Application.LoadComponent(new Uri("Norrilia.WPF.C;component/Themes/TooltipTemplates.xaml", UriKind.Relative));
        aoApplication.Resources.MergedDictionaries.Add(loResource);

    }

   public static string AskFileSaveName(Window? aoParent, string asExtension, string asFilter, string asFileName)
   {
      // Stays empty if the user cancels the first dialog.
      var lsResult = "";
      bool? loResult;
      var loSaveDialog = new VistaSaveFileDialog();
      loSaveDialog.DefaultExt = asExtension;
      loSaveDialog.Filter = asFilter;

      loSaveDialog.InitialDirectory = Workspace.DialogPath;
      loSaveDialog.FileName = asFileName;

      // Shows the dialog again until the chosen name is accepted or the user cancels.
      while (true)
      {
         try
         {
            loResult = loSaveDialog.ShowDialog(aoParent);
            if (loResult.GetValueOrDefault())
               lsResult = loSaveDialog.FileName;
            else
               break;
         }
         catch (Win32Exception)
         {
            // If the dialog cannot open, the start folder and file name are cleared and it is
            // shown again.
            loSaveDialog.InitialDirectory = "";
            loSaveDialog.FileName = "";
            continue;
         }
         catch (Exception loEx)
         {
            // Any other failure is logged and ends the prompt.
            Instrumentation.AddException(loEx, typeof(WpfUtils));
            break;
         }
         // An empty name ends the loop.
         if (!(lsResult?.Length > 0))
            break;
         try
         {
            // Saves the chosen file's folder as the next start folder. A path that is too long
            // shows a message, and an ArgumentException reopens the dialog without a message.
            var loPath = Path.GetDirectoryName(lsResult);
            Workspace.DialogPath = loPath;
         }
         catch (PathTooLongException)
         {
            MessageBox.Show(aoParent, Strings.PathTooLong, Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            continue;
         }
         catch (ArgumentException)
         {
            continue;
         }
         // The path was accepted.
         break;
      }
      return lsResult;
   }

   /// <summary>
   /// Location takes latitude first, so northings come before eastings: eastings [10.5] and
   /// northings [59.9] give Location(59.9, 10.5). The loop length comes from the eastings array, so
   /// the northings array needs at least as many items.
   /// </summary>
   public static LocationCollection CreateMapLocations(double[] afEastings, double[] afNorthings)
   {
      var results = new LocationCollection();
      for (var loop = 0; loop < afEastings.Length; ++loop)
      {
         results.Add(new Location(afNorthings[loop], afEastings[loop]));
      }

      return results;
   }

    /// <summary>
    /// Convert a Bitmap into a BitmapImage, suitable for WPF.
    /// From https://stackoverflow.com/questions/22499407/how-to-display-a-bitmap-in-a-wpf-image
    /// </summary>
    /// <param name="aoBitmap">The Bitmap</param>
    /// <returns>The converted image</returns>
    public static BitmapImage? BitmapToImageSource(System.Drawing.Image aoBitmap)
    {
        // The image is encoded as PNG into memory. If encoding fails, the result is null.
        MemoryStream? loStream = null;
        BitmapImage? loImage = null;
        try
        {
            loStream = new MemoryStream();
            aoBitmap.Save(loStream, ImageFormat.Png);
            // Rewinds the stream so the decoder reads from the first byte.
            loStream.Seek(0, SeekOrigin.Begin);
            loImage = new BitmapImage();
            loImage.BeginInit();
            // With OnLoad, EndInit reads the whole stream, so the image does not depend on the
            // stream afterwards.
            loImage.CacheOption = BitmapCacheOption.OnLoad;
            loImage.StreamSource = loStream;
            loImage.EndInit();
        }
        catch
        {
            loStream?.Dispose();
        }
        return loImage;
    }

    /// <summary>
    /// Decodes from the stream's current position. There is no catch, so data that cannot be
    /// decoded throws to the caller.
    /// </summary>
    public static void ImageStreamToClipboard(Stream aoStream)
    {
        var loImage = new BitmapImage();
        loImage.BeginInit();
        loImage.StreamSource = aoStream;
        loImage.EndInit();
        Clipboard.SetImage(loImage);
    }

    /// <summary>
    /// Spaces are removed, so display names from AllColors, such as "Alice Blue", parse back to the
    /// colour. On null, empty or unknown input, it returns false and the colour is Transparent, and
    /// any error is swallowed.
    /// </summary>
    public static bool ConvertNameToColor(string? asName, out Color aoTarget)
    {
        var lbResult = false;
        aoTarget = Colors.Transparent;
        try
        {
            if (!string.IsNullOrEmpty(asName))
            {
                var loColor = ColorConverter.ConvertFromString(asName.Replace(" ", ""));
                if (loColor != null)
                {
                    aoTarget = (Color)loColor;
                    lbResult = true;
                }
            }
        }
        catch
        {
            // ignore.
        }

        return lbResult;
    }

   /// <summary>
   /// Writes the column captions separated by tabs, then each row with CRLF written before it, so
   /// the output has no line break at the end. Null cells are written as empty. For columns A and B
   /// and one row (1, null), the output is "A\tB\r\n1\t".
   /// </summary>
   public static void SaveDataTableToStream(DataTable aoTable, TextWriter aoTextWriter)
   {
      var loFirst = true;
      for (var liCol = 0; liCol < aoTable.Columns.Count; ++liCol)
      {
         if (loFirst)
            loFirst = false;
         else
            aoTextWriter.Write('\t');
         aoTextWriter.Write(aoTable.Columns[liCol].Caption);
      }

      foreach (DataRow loRow in aoTable.Rows)
      {
         loFirst = true;
         for (var liCol = 0; liCol < aoTable.Columns.Count; ++liCol)
         {
            if (loFirst)
            {
               loFirst = false;
               // The line break comes before a row's first cell, not after its last one.
               aoTextWriter.Write("\r\n");
            }
            else
               aoTextWriter.Write('\t');
            if (loRow.IsNull(liCol))
               aoTextWriter.Write("");
            else
               aoTextWriter.Write(loRow[liCol].ToString());
         }
      }
   }

   /// <summary>
   /// Uses the same format as SaveDataTableToStream, but the rows come in the view's sort order and
   /// filter. The view must have a Table.
   /// </summary>
   public static void SaveDataViewToStream(DataView aoView, TextWriter aoTextWriter)
   {
      var loFirst = true;
      for (var liCol = 0; liCol < aoView.Table!.Columns.Count; ++liCol)
      {
         if (loFirst)
            loFirst = false;
         else
            aoTextWriter.Write('\t');
         aoTextWriter.Write(aoView.Table.Columns[liCol].Caption);
      }

      foreach (DataRowView loRowView in aoView)
      {
         loFirst = true;
         for (var liCol = 0; liCol < aoView.Table.Columns.Count; ++liCol)
         {
            if (loFirst)
            {
               loFirst = false;
               aoTextWriter.Write("\r\n");
            }
            else
               aoTextWriter.Write('\t');
            if (loRowView.Row.IsNull(liCol))
               aoTextWriter.Write(string.Empty);
            else
               aoTextWriter.Write(loRowView.Row[liCol].ToString());
         }
      }
   }
}
