using System;
using System.Windows.Markup;

namespace LORDATIX.UI.Win
{
	/// <summary>Base of value converters: as a markup extension a converter can be written inline in XAML.</summary>
	public abstract class BaseConverter : MarkupExtension
	{
		public override object ProvideValue(IServiceProvider aoServiceProvider) => this;
	}
}
