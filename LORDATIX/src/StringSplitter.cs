using System;

namespace LORDATIX
{
	/// <summary>
	/// Splits lines into a reused field buffer. Fields past the buffer's end are dropped; unused
	/// slots become empty. With a quote character, separators inside quotes do not split, the
	/// quotes are removed and a doubled quote stands for one.
	/// </summary>
	public class StringSplitter
	{
		private readonly string[] mFields;
		private readonly char mSeparator;
		private readonly char? mQuote;

		public StringSplitter(string[] asFields, char acSeparator)
		{
			this.mFields = asFields ?? throw new ArgumentNullException(nameof(asFields));
			this.mSeparator = acSeparator;
		}

		public StringSplitter(string[] asFields, char acSeparator, char acQuote) : this(asFields, acSeparator)
		{
			this.mQuote = acQuote;
		}

		/// <summary>Splits the line into the buffer; returns the number of fields stored.</summary>
		public int Split(string asLine) => this.DoSplit(asLine, false);

		/// <summary>As Split, with every field trimmed of white space.</summary>
		public int SplitAndTrim(string asLine) => this.DoSplit(asLine, true);

		private int DoSplit(string asLine, bool abTrim)
		{
			int liField = 0;
			if (asLine != null && this.mFields.Length > 0)
			{
				var loField = new System.Text.StringBuilder();
				bool lbQuoted = false;
				for (int i = 0; i <= asLine.Length; i++)
				{
					if (i == asLine.Length || (!lbQuoted && asLine[i] == this.mSeparator))
					{
						string lsField = loField.ToString();
						this.mFields[liField++] = abTrim ? lsField.Trim() : lsField;
						loField.Clear();
						if (liField == this.mFields.Length) break;
					}
					else if (this.mQuote.HasValue && asLine[i] == this.mQuote.Value)
					{
						if (lbQuoted && i + 1 < asLine.Length && asLine[i + 1] == this.mQuote.Value) { loField.Append(asLine[i]); i++; }
						else lbQuoted = !lbQuoted;
					}
					else loField.Append(asLine[i]);
				}
			}
			for (int i = liField; i < this.mFields.Length; i++) this.mFields[i] = string.Empty;
			return liField;
		}
	}
}
