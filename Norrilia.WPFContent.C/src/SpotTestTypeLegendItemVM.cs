/*
 * Exposes one legend item of a spot test type for editing. Comparison, fill colour and threshold
 * are bound here, and each change that actually alters the value is pushed into the wrapped
 * LegendItem.
 */
using System;
using System.Drawing;
using LORDATIX.UI.Win;
using Norrilia.Common;
using Norrilia.Readers;

namespace Norrilia.WPFContent
{
    public class SpotTestTypeLegendItemVM : ViewModelBase2
    {
        internal LegendItem Model { get; private set; }

        private ListItem<eComparison> mComparison;
        public ListItem<eComparison> Comparison
        {
            get => mComparison;
            set
            {
                if (SetProperty(ref mComparison, value))
                {
                    // Only the enum value of the selected list item is stored in the model.
                    Model.StartComparison = value.Value;
                }
            }
        }

        private ColorVM mSelectedColor;
        public ColorVM SelectedColor
        {
            get => mSelectedColor;
            set
            {
                if (SetProperty(ref mSelectedColor, value))
                {
                    // Only red, green and blue are copied; the three-argument Color.FromArgb makes
                    // the fill fully opaque, so the brush's alpha does not reach the model.
                    Model.FillColor = Color.FromArgb(value.Brush.Color.R, value.Brush.Color.G, value.Brush.Color.B);
                }
            }
        }

        private float mThreshold;
        public float Threshold
        {
            get => mThreshold;
            set
            {
                if (SetProperty(ref mThreshold, value))
                {
                    Model.Threshold = value;
                }
            }
        }

        /// <summary>
        /// The backing fields start at their defaults and are not read from the model, so the model
        /// changes only when a bound property is set.
        /// </summary>
        public SpotTestTypeLegendItemVM(LegendItem aoModel)
        {
            if (aoModel is null)
            {
                throw new ArgumentNullException(nameof(aoModel));
            }

            Model = aoModel;
        }
    }
}
