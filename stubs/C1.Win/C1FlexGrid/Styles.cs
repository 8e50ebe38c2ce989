// Stand-in for ComponentOne C1FlexGrid for WinForms (C1.Win.C1FlexGrid): cell styles and the
// StyleInfo text ("Name{Key:Value;...}" entries) the designers set.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

namespace C1.Win.C1FlexGrid
{
    public class CellStyle
    {
        private readonly C1FlexGrid _grid;
        private Font _font;
        private TextAlignEnum? _align;

        internal CellStyle(C1FlexGrid grid, string name) { _grid = grid; Name = name; }

        public string Name { get; }
        /// <summary>Color.Empty means: take the colour of the Normal style.</summary>
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public string Format { get; set; } = string.Empty;

        public Font Font
        {
            get { return _font ?? (Name == "Normal" ? _grid.Font : _grid.Styles.Normal.Font); }
            set { _font = value; _grid.Invalidate(); }
        }

        public TextAlignEnum TextAlign
        {
            get { return _align ?? (Name == "Normal" ? TextAlignEnum.GeneralCenter : _grid.Styles.Normal.TextAlign); }
            set { _align = value; _grid.Invalidate(); }
        }

        internal bool HasTextAlign => _align.HasValue;

        /// <summary>Applies one "Key:Value" pair of a StyleInfo entry; unknown keys are kept nowhere.</summary>
        internal void Apply(string key, string value)
        {
            try
            {
                // Only these five keys are read here. ComponentOne's style text can also carry
                // keys such as Border, Margins, WordWrap or ImageAlign, and this stub drops them,
                // so those settings never reach the style.
                switch (key.Trim())
                {
                    case "BackColor": BackColor = (Color)new ColorConverter().ConvertFromInvariantString(value); break;
                    case "ForeColor": ForeColor = (Color)new ColorConverter().ConvertFromInvariantString(value); break;
                    case "Font": _font = (Font)new FontConverter().ConvertFromInvariantString(value); break;
                    case "TextAlign": _align = (TextAlignEnum)Enum.Parse(typeof(TextAlignEnum), value, true); break;
                    case "Format": Format = value; break;
                }
            }
            catch (Exception ex) when (ex is FormatException || ex is ArgumentException || ex is NotSupportedException)
            {
                // A value this stand-in cannot read leaves the style as it was.
            }
        }
    }

    public class CellStyleCollection : IEnumerable<CellStyle>
    {
        private readonly Dictionary<string, CellStyle> _styles = new Dictionary<string, CellStyle>(StringComparer.OrdinalIgnoreCase);
        private readonly C1FlexGrid _grid;

        internal CellStyleCollection(C1FlexGrid grid)
        {
            _grid = grid;
            foreach (CellStyleEnum e in Enum.GetValues(typeof(CellStyleEnum))) Add(e.ToString());
            Normal.BackColor = SystemColors.Window; Normal.ForeColor = SystemColors.WindowText;
            Fixed.BackColor = SystemColors.Control; Fixed.ForeColor = SystemColors.ControlText;
            Highlight.BackColor = SystemColors.Highlight; Highlight.ForeColor = SystemColors.HighlightText;
            EmptyArea.BackColor = SystemColors.AppWorkspace;
        }

        public CellStyle this[CellStyleEnum style] => _styles[style.ToString()];
        public CellStyle this[string name] => _styles.TryGetValue(name, out var s) ? s : null;
        public int Count => _styles.Count;
        public CellStyle Normal => this[CellStyleEnum.Normal];
        public CellStyle Alternate => this[CellStyleEnum.Alternate];
        public CellStyle Fixed => this[CellStyleEnum.Fixed];
        public CellStyle Highlight => this[CellStyleEnum.Highlight];
        public CellStyle Focus => this[CellStyleEnum.Focus];
        public CellStyle EmptyArea => this[CellStyleEnum.EmptyArea];

        public CellStyle Add(string name)
        {
            if (!_styles.TryGetValue(name, out var s)) _styles[name] = s = new CellStyle(_grid, name);
            return s;
        }

        /// <summary>Reads StyleInfo text: entries "Name{Key:Value;Key:Value;}" one after another.</summary>
        internal void Parse(string info)
        {
            if (string.IsNullOrEmpty(info)) return;
            foreach (var entry in info.Split('}'))
            {
                int open = entry.IndexOf('{');
                if (open <= 0) continue;
                var style = Add(entry.Substring(0, open).Trim());
                foreach (var pair in entry.Substring(open + 1).Split(';'))
                {
                    int colon = pair.IndexOf(':');
                    if (colon > 0) style.Apply(pair.Substring(0, colon), pair.Substring(colon + 1).Trim());
                }
            }
        }

        public IEnumerator<CellStyle> GetEnumerator() => _styles.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
