using System;
using System.Collections.Generic;
using System.Windows.Media;

namespace Norrilia.WPFContent;

/// <summary>
/// A named solid colour, as offered in the colour pickers.
/// </summary>
public class ColorVM
{
    public SolidColorBrush Brush { get; }

    public string Text { get; }

    public ColorVM(SolidColorBrush brush, string name)
    {
        Brush = brush;
        Text = name;
    }

    public override string ToString() => Text;
}

/// <summary>
/// Orders colours by hue, then saturation, then brightness (HSB), so that like colours sit together.
/// </summary>
public class ColorViewModelHsbComparer : IComparer<ColorVM>
{
    public int Compare(ColorVM? x, ColorVM? y)
    {
        if (ReferenceEquals(x, y)) return 0;
        if (x is null) return -1;
        if (y is null) return 1;
        var a = ToDrawing(x.Brush.Color);
        var b = ToDrawing(y.Brush.Color);
        var result = a.GetHue().CompareTo(b.GetHue());
        if (result == 0) result = a.GetSaturation().CompareTo(b.GetSaturation());
        if (result == 0) result = a.GetBrightness().CompareTo(b.GetBrightness());
        return result;
    }

    private static System.Drawing.Color ToDrawing(Color c) => System.Drawing.Color.FromArgb(c.A, c.R, c.G, c.B);
}
