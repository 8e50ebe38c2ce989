/*
 * Maps PDFsharp font requests to TrueType files on disk. A static index built once maps file names
 * without extension to their paths. ResolveTypeface picks an ordered list of candidates from the
 * family and style and returns the first indexed file. That file's path becomes the face name that
 * GetFont later reads.
 */
using System;
using System.Collections.Generic;
using System.IO;
using PdfSharp.Fonts;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    /// <summary>
    /// Finds the report fonts (Oswald, Arial, the monospace decorations font) as font files in the
    /// system font folders; a family that is not installed falls back to a metric-near DejaVu face.
    /// </summary>
    internal class ReportFontResolver : IFontResolver
    {
        private static readonly Dictionary<string, string> s_Files = IndexFontFiles();

        private static Dictionary<string, string> IndexFontFiles()
        {
            // Case-insensitive keys let "arial" match "Arial.ttf"; a later file with the same name
            // overwrites the earlier path.
            var files = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string dir in new[] { Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts", "/usr/local/share/fonts" })
            {
                if (string.IsNullOrEmpty(dir) || !Directory.Exists(dir)) continue;
                foreach (string file in Directory.GetFiles(dir, "*.ttf", SearchOption.AllDirectories))
                    files[Path.GetFileNameWithoutExtension(file)] = file;
            }
            return files;
        }

        public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic)
        {
            string family = familyName.ToLowerInvariant();
            string[] candidates;
            // Light wins over bold: "Oswald Light" with isBold picks Oswald-Light, and bold is
            // then simulated.
            if (family.Contains("oswald"))
                candidates = new[] { family.Contains("light") ? "Oswald-Light" : (isBold || family.Contains("bold")) ? "Oswald-Bold" : "Oswald-Regular", "DejaVuSansCondensed" };
            else if (family.Contains("mono") || family.Contains("courier"))
                candidates = new[] { "cour", "DejaVuSansMono" };
            else
                candidates = new[] { "arial", "LiberationSans-Regular", "DejaVuSans" };

            string suffix = isBold ? (isItalic ? "-BoldOblique" : "-Bold") : isItalic ? "-Oblique" : "";
            foreach (string name in candidates)
            {
                string file;
                // Only DejaVu candidates try a styled file first, e.g. bold italic DejaVuSans
                // looks up DejaVuSans-BoldOblique.
                if (suffix.Length > 0 && name.StartsWith("DejaVu") && s_Files.TryGetValue(name + suffix, out file))
                    return new FontResolverInfo(file);
                // Otherwise bold is simulated unless the name contains Bold, and italic is
                // simulated whenever it is requested.
                if (s_Files.TryGetValue(name, out file))
                    return new FontResolverInfo(file, isBold && !name.Contains("Bold"), isItalic);
            }
            // If no candidate is installed, the result is null.
            return null;
        }

        public byte[] GetFont(string faceName)
        {
            return File.ReadAllBytes(faceName);
        }
    }
}
