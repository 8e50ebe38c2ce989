namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Drawing;

    /// <summary>
    /// Stellt ein ColorScheme zur Verfügung, dass verwendet wird um Messwerte farbig darzustellen
    /// </summary>
    public class ColorScheme
    {
        /// <summary>
        /// Lazily created shared instances; creation is not locked, so concurrent first access may
        /// build two objects.
        /// </summary>
        private static ColorScheme schemeIron;
        private static ColorScheme schemeRainbow;

        /// <summary>
        /// Nodes are percent positions (0..100) of the value range, in ascending order, each with
        /// the colour at that position.
        /// </summary>
        private List<Tuple<short, Color>> colorNodes = new List<Tuple<short, Color>>();
        private Color colorBelowMin = Color.Black;
        private string name;

        private ColorScheme()
        {
        }

        /// <summary>
        /// Gibt den Namen von der ColorScheme zurück
        /// </summary>
        public string Name
        {
            get
            {
                return name;
            }
        }

        /// <summary>
        /// Gibt alle Nodes von der ColorScheme zurück.
        /// </summary>
        public Tuple<short, Color>[] ColorNodes
        {
            get
            {
                // Returns a copy so callers cannot change the shared scheme's nodes.
                return colorNodes.ToArray();
            }
        }

        /// <summary>
        /// Gibt die Color von der ColorScheme zurück, die verwendet wird falls die Messdaten unter der kleinsten Grenze liegen
        /// </summary>
        public Color ColorBelowMin
        {
            get
            {
                return colorBelowMin;
            }
        }

        /// <summary>
        /// Iron ColorScheme.
        /// Das Iron ColorScheme besteht aus Farben von schwarz bis weiss in dieser Reihenfolge.
        /// </summary>
        public static ColorScheme Iron
        {
            get
            {
                if (schemeIron == null)
                {
                    schemeIron = new ColorScheme();
                    schemeIron.name = "Iron";
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(0, Color.Black));
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(5, Color.FromArgb(122, 0, 168)));
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(20, Color.FromArgb(244, 91, 53)));
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(40, Color.FromArgb(255, 150, 0)));
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(60, Color.FromArgb(255, 192, 0)));
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(80, Color.FromArgb(255, 228, 50)));
                    schemeIron.colorNodes.Add(new Tuple<short, Color>(100, Color.White));
                }

                return schemeIron;
            }
        }

        /// <summary>
        /// Rainbow ColorScheme.
        /// Das Rainbow ColorScheme besteht aus Farben von blau bis magenta.
        /// </summary>
        public static ColorScheme Rainbow
        {
            get
            {
                if (schemeRainbow == null)
                {
                    schemeRainbow = new ColorScheme();
                    schemeRainbow.name = "Rainbow";
                    schemeRainbow.colorNodes.Add(new Tuple<short, Color>(0, Color.Blue));
                    schemeRainbow.colorNodes.Add(new Tuple<short, Color>(20, Color.Turquoise));
                    schemeRainbow.colorNodes.Add(new Tuple<short, Color>(40, Color.FromArgb(0, 255, 0)));
                    schemeRainbow.colorNodes.Add(new Tuple<short, Color>(60, Color.Yellow));
                    schemeRainbow.colorNodes.Add(new Tuple<short, Color>(80, Color.Red));
                    schemeRainbow.colorNodes.Add(new Tuple<short, Color>(100, Color.FromArgb(255, 0, 255)));
                }

                return schemeRainbow;
            }
        }

        /// <summary>
        /// Case-sensitive match against "Iron" or "Rainbow"; any other name, including null, throws
        /// ArgumentException.
        /// </summary>
        public static ColorScheme Parse(String name)
        {
            if (name == Iron.Name)
            {
                return Iron;
            }
            else if (name == Rainbow.Name)
            {
                return Rainbow;
            }

            throw new ArgumentException("'" + name + "' is not a valid ColorScheme");
        }

        /// <summary>
        /// Erstellt eine ThicknessScheme
        /// </summary>
        /// <param name="minValid">Minimaler gültiger Wert</param>
        /// <param name="maxValid">Maximaler gültiger Wert</param>
        /// <param name="colorMap">true wenn die Color Map berechnet wird. false wenn die Karte berechnet wird</param>
        /// <returns>ThicknessScheme</returns>
        public static ColorScheme CreateThicknessScheme(double minValid, double maxValid, bool colorMap = false)
        {
            // Guards the division below; a non-positive maximum becomes 1.
            if (maxValid <= 0d)
            {
                maxValid = 1d;
            }

            ColorScheme scheme = new ColorScheme();
            scheme.name = "Thickness";

            // The -1 node and colorBelowMin make values below the range red.
            scheme.colorNodes.Add(new Tuple<short, Color>(-1, Color.Red));
            scheme.colorBelowMin = Color.Red;

            //0% -> valid*minValid/maxValid
            short minNode = (short)(100.0 * minValid / maxValid);
            //Zwischenwert in der Mitte zwischen minNode und 100%
            short halfNode = (short)(minNode / 2 + 50);

            // For the legend, fixed positions replace the computed ones so the bands are evenly
            // spaced.
            if (colorMap)
            {
                minNode = 33;
                halfNode = 66;
            }

            // Two nodes at the same position give a hard step from orange to green at minNode
            // instead of a gradient. Example: minValid 3, maxValid 4 gives minNode 75 and halfNode
            // 87 by integer division (37 + 50).
            scheme.colorNodes.Add(new Tuple<short, Color>(minNode, Color.Orange));
            scheme.colorNodes.Add(new Tuple<short, Color>(minNode, Color.Green));
            scheme.colorNodes.Add(new Tuple<short, Color>(halfNode, Color.LightGreen));
            scheme.colorNodes.Add(new Tuple<short, Color>(100, Color.Blue));

            return scheme;
        }
    }
}
