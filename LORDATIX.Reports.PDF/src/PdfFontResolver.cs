/*
 * Resolves PdfSharp font requests to TrueType files on disk. A static index, built once when the
 * class is first used, maps each .ttf file name without extension to its path. ResolveTypeface
 * picks a face from that index and passes the path as the face name, which GetFont later reads.
 */
using System;
using System.Collections.Generic;
using System.IO;
using PdfSharp.Fonts;

namespace LORDATIX.Reports.PDF
{
    /// <summary>
    /// Finds the report font as a TrueType file in the system font folders: Arial where installed,
    /// otherwise Liberation Sans or DejaVu Sans (Linux).
    /// </summary>
    internal sealed class PdfFontResolver : IFontResolver
    {
        private static readonly Dictionary<string, string> s_Files = IndexFontFiles();

        private static Dictionary<string, string> IndexFontFiles()
        {
            var files = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // A file name found again in a later folder replaces the earlier path, so the last one
            // indexed wins.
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
            // Each array's order sets the preference, Arial before Liberation before DejaVu: with
            // only DejaVu installed, bold italic gives DejaVuSans-BoldOblique.
            string[] faces = isBold
                ? (isItalic ? new[] { "arialbi", "LiberationSans-BoldItalic", "DejaVuSans-BoldOblique" } : new[] { "arialbd", "LiberationSans-Bold", "DejaVuSans-Bold" })
                : (isItalic ? new[] { "ariali", "LiberationSans-Italic", "DejaVuSans-Oblique" } : new[] { "arial", "LiberationSans-Regular", "DejaVuSans" });
            foreach (string face in faces)
                if (s_Files.TryGetValue(face, out string file)) return new FontResolverInfo(file);
            // No styled face installed: simulate the style on the regular face.
            foreach (string face in new[] { "arial", "LiberationSans-Regular", "DejaVuSans" })
                if (s_Files.TryGetValue(face, out string file)) return new FontResolverInfo(file, isBold, isItalic);
            // familyName is never consulted, so null means none of the three regular faces is
            // indexed.
            return null;
        }

        public byte[] GetFont(string faceName) => File.ReadAllBytes(faceName);
    }
}
