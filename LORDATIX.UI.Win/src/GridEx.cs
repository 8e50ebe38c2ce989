using System;
using System.Collections;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// The program's table grid: a C1FlexGrid bound to a DataTable or DataView that takes its column captions
	/// and display formats from the bound columns and copies its rows to the clipboard as tab-separated text.
	/// </summary>
	public class GridEx : C1FlexGrid
	{
		#region Styles and formats

		/// <summary>
		/// Gives the grid the program's look: window colours for the cells, centred headers, the system
		/// highlight for the cursor and, with abAlternateRows, a light tint on every second data row.
		/// </summary>
		public void InitializeStyles(bool abAlternateRows = true)
		{
			this.Styles.Normal.BackColor = SystemColors.Window;
			this.Styles.Normal.ForeColor = SystemColors.WindowText;
			this.Styles.Fixed.BackColor = SystemColors.Control;
			this.Styles.Fixed.ForeColor = SystemColors.ControlText;
			this.Styles.Fixed.TextAlign = TextAlignEnum.CenterCenter;
			this.Styles.Highlight.BackColor = SystemColors.Highlight;
			this.Styles.Highlight.ForeColor = SystemColors.HighlightText;
			this.Styles.Focus.BackColor = SystemColors.Highlight;
			this.Styles.Focus.ForeColor = SystemColors.HighlightText;
			this.Styles.EmptyArea.BackColor = SystemColors.Window;
			this.Styles.Alternate.BackColor = abAlternateRows ? Color.FromArgb(240, 244, 250) : Color.Empty;
			this.Invalidate();
		}

		/// <summary>
		/// Puts the caption and the display format of each bound DataColumn on its grid column. The format is
		/// the column's ExtendedProperties entry holding a format string or a NumberFormatInfo (whose decimal
		/// digits give "N" + digits), whatever its key.
		/// </summary>
		public void UpdateColumnFormats()
		{
			DataTable loTable = this.BoundTable;
			if (loTable == null) return;
			for (int c = this.Cols.Fixed; c < this.Cols.Count; c++)
			{
				Column loCol = this.Cols[c];
				if (loCol.Name.Length == 0 || !loTable.Columns.Contains(loCol.Name)) continue;
				DataColumn loData = loTable.Columns[loCol.Name];
				loCol.Caption = loData.Caption;
				string lsFormat = FormatOf(loData);
				if (lsFormat != null) loCol.Format = lsFormat;
			}
			this.Invalidate();
		}

		private static string FormatOf(DataColumn aoColumn)
		{
			foreach (DictionaryEntry loEntry in aoColumn.ExtendedProperties)
			{
				if (loEntry.Value is string lsFormat) return lsFormat;
				if (loEntry.Value is NumberFormatInfo loInfo) return "N" + loInfo.NumberDecimalDigits.ToString(CultureInfo.InvariantCulture);
			}
			return null;
		}

		private DataTable BoundTable => this.DataSource as DataTable ?? (this.DataSource as DataView)?.Table;

		#endregion

		#region Sizes and drawing

		/// <summary>Sets the width in inches at the screen's resolution.</summary>
		public void SetWidth(double adInches)
		{
			using (Graphics g = this.CreateGraphics())
				this.Width = Convert.ToInt32(adInches * g.DpiX);
		}

		/// <summary>Makes the grid exactly as tall as its visible rows (plus the border).</summary>
		public void AutoSizeHeight()
		{
			int liHeight = this.Rows.Sum(r => r.HeightDisplay);
			this.Height = liHeight + (this.Height - this.ClientSize.Height);
		}

		public void SuspendRedraw() => this.Redraw = false;

		public void ResumeRedraw() => this.Redraw = true;

		#endregion

		#region Clipboard

		/// <summary>
		/// Copies the visible data columns as tab-separated text, one line per row, with the column captions
		/// as the first line when abHeaders. The rows are the grid's own, or those of aoView when given.
		/// </summary>
		public void CopyToClipboard(bool abHeaders, DataView aoView = null)
		{
			string lsText = this.ToText(abHeaders, aoView);
			if (lsText.Length > 0) Clipboard.SetText(lsText);
		}

		private string ToText(bool abHeaders, DataView aoView)
		{
			int[] laCols = Enumerable.Range(this.Cols.Fixed, Math.Max(0, this.Cols.Count - this.Cols.Fixed))
				.Where(c => this.Cols[c].Visible).ToArray();
			var loText = new StringBuilder();
			if (abHeaders)
				AppendLine(loText, laCols.Select(c => this.Cols[c].Caption ?? this.Cols[c].Name));
			if (aoView == null)
			{
				for (int r = this.Rows.Fixed; r < this.Rows.Count; r++)
					if (this.Rows[r].Visible) AppendLine(loText, laCols.Select(c => this.GetDataDisplay(r, c)));
			}
			else
			{
				foreach (DataRowView loRow in aoView)
					AppendLine(loText, laCols.Select(c => Display(loRow, this.Cols[c])));
			}
			return loText.ToString();
		}

		private static string Display(DataRowView aoRow, Column aoCol)
		{
			if (!aoRow.DataView.Table.Columns.Contains(aoCol.Name)) return string.Empty;
			object loValue = aoRow[aoCol.Name];
			if (loValue == null || loValue is DBNull) return string.Empty;
			if (!string.IsNullOrEmpty(aoCol.Format) && loValue is IFormattable f) return f.ToString(aoCol.Format, CultureInfo.CurrentCulture);
			return Convert.ToString(loValue, CultureInfo.CurrentCulture);
		}

		/// <summary>Tabs and line breaks inside a cell would break the table apart, so they become spaces.</summary>
		private static void AppendLine(StringBuilder aoText, System.Collections.Generic.IEnumerable<string> aoCells)
		{
			aoText.Append(string.Join("\t", aoCells.Select(s => (s ?? string.Empty).Replace("\r\n", " ").Replace('\n', ' ').Replace('\r', ' ').Replace('\t', ' '))));
			aoText.Append("\r\n");
		}

		#endregion
	}
}
