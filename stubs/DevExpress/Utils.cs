// Stand-in for DevExpress.Utils (DevExpress WinForms common types): DefaultBoolean, alignments,
// AppearanceObject and the default ToolTipController, as far as the program uses them.
using System;
using System.Drawing;

namespace DevExpress.Utils
{
    public enum DefaultBoolean { True, False, Default }
    public enum HorzAlignment { Default, Near, Center, Far }
    public enum VertAlignment { Default, Top, Center, Bottom }
    public enum ToolTipLocation { Default, BottomLeft, BottomCenter, BottomRight, TopLeft, TopCenter, TopRight, LeftTop, LeftCenter, LeftBottom, RightTop, RightCenter, RightBottom }

    /// <summary>Which appearance settings are in force.</summary>
    public class AppearanceOptions
    {
        internal event EventHandler Changed;
        bool useBackColor, useForeColor, useFont, useTextOptions;
        void Set(ref bool f, bool v) { f = v; Changed?.Invoke(this, EventArgs.Empty); }
        public bool UseBackColor { get => useBackColor; set => Set(ref useBackColor, value); }
        public bool UseForeColor { get => useForeColor; set => Set(ref useForeColor, value); }
        public bool UseFont { get => useFont; set => Set(ref useFont, value); }
        public bool UseTextOptions { get => useTextOptions; set => Set(ref useTextOptions, value); }
    }

    public class TextOptions
    {
        internal event EventHandler Changed;
        HorzAlignment h; VertAlignment v;
        public HorzAlignment HAlignment { get => h; set { h = value; Changed?.Invoke(this, EventArgs.Empty); } }
        public VertAlignment VAlignment { get => v; set { v = value; Changed?.Invoke(this, EventArgs.Empty); } }
    }

    /// <summary>Colours, font and text options of a control; raises Changed so the owner can apply them.</summary>
    public class AppearanceObject
    {
        /// <summary>Font the stand-in controls draw with when none is given.</summary>
        public static Font DefaultFont { get; set; } = SystemFonts.DefaultFont;
        public event EventHandler Changed;
        Color back = Color.Empty, fore = Color.Empty; Font font;
        public AppearanceObject()
        {
            Options.Changed += (s, e) => OnChanged();
            TextOptions.Changed += (s, e) => OnChanged();
        }
        void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);
        public AppearanceOptions Options { get; } = new AppearanceOptions();
        public TextOptions TextOptions { get; } = new TextOptions();
        public Color BackColor { get => back; set { back = value; OnChanged(); } }
        public Color ForeColor { get => fore; set { fore = value; OnChanged(); } }
        public Font Font { get => font ?? DefaultFont; set { font = value; OnChanged(); } }

        internal StringFormat CreateStringFormat(HorzAlignment fallback)
        {
            var h = Options.UseTextOptions && TextOptions.HAlignment != HorzAlignment.Default ? TextOptions.HAlignment : fallback;
            return new StringFormat
            {
                Alignment = h == HorzAlignment.Far ? StringAlignment.Far : h == HorzAlignment.Center ? StringAlignment.Center : StringAlignment.Near,
                LineAlignment = StringAlignment.Center,
                Trimming = StringTrimming.EllipsisCharacter,
                FormatFlags = StringFormatFlags.NoWrap
            };
        }
    }

    /// <summary>Settings for the tooltips of the stand-in bars and ribbon.</summary>
    public class ToolTipController
    {
        public static ToolTipController DefaultController { get; } = new ToolTipController();
        public bool Rounded { get; set; }
        public bool ShowBeak { get; set; }
        public ToolTipLocation ToolTipLocation { get; set; }
        public int InitialDelay { get; set; } = 500;

        internal System.Windows.Forms.ToolTip CreateToolTip(System.ComponentModel.IContainer container)
        {
            var tip = container == null ? new System.Windows.Forms.ToolTip() : new System.Windows.Forms.ToolTip(container);
            tip.InitialDelay = InitialDelay;
            return tip;
        }
    }
}
