/*
 * Describes one kind of spot test: its names, a unit (a predefined eUnit or a free-text unit,
 * chosen by UseCustomUnit), a shape, colors, and legend items that map numbers to fill colors.
 * TranslateValueToColor asks DistanceToThreshold about each legend item and keeps the nearest item
 * the value satisfies. DeepCopy builds a new instance and fills it through CopyTo, which clones
 * the legend items instead of sharing them. ReadXml and WriteXml use the same element names, and
 * the key is an attribute on an enclosing element that the caller opens.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using LORDATIX;
using LORDATIX.Collections;
using LORDATIX.Units;

namespace Norrilia.Common
{
	/// <summary>
	/// Defines a spot test type used in colorizing point layers in views and in legends.
	/// </summary>
	public sealed class SpotTestType : IKey<string>, IXmlSerializable
	{
		#region Properties
		public string Key { get; private set; }

		public string Name { get; set; }

		public string ShortName { get; set; }

		public Color DefaultColor { get; set; }

		public Color BorderColor { get; set; }

		public string CustomUnit { get; set; }

		public bool UseCustomUnit { get; set; }

		public eUnit PredefinedUnit { get; set; }

		public SpotTestShape Shape { get; set; }

		public ObservableItemCollection<LegendItem> LegendItems { get; }
		#endregion // Properties

		#region Methods
		public SpotTestType()
			:
			this( Utility.CreateGuidString() )
		{ }

		/// <summary>
		/// Strings start empty rather than null, because SpotTestTypeCollection compares names by
		/// calling methods on them. Both colors start black and the shape starts as Circle.
		/// </summary>
		public SpotTestType( string aKey )
		{
			Key = aKey;
			Name = "";
			ShortName = "";
			CustomUnit = "";
			DefaultColor = Color.Black;
			BorderColor = Color.Black;
			Shape = SpotTestShape.Circle;

			LegendItems = new ObservableItemCollection<LegendItem>();
		}

		/// <summary>
		/// Performs a deep copy from this instance into a new instance, with an option to preserve the original key.
		/// </summary>
		/// <param name="aCreateNewKey">True if a new Key value is to be generated, false to preserve the current Key.</param>
		/// <returns>A copy of this instance.</returns>
		public SpotTestType DeepCopy( bool aCreateNewKey )
		{
			SpotTestType copy;

			if ( aCreateNewKey )
			{
				copy = new SpotTestType();
			}
			else
			{
				copy = new SpotTestType( Key );
			}

			CopyTo( copy );

			return copy;
		}

		/// <summary>
		/// Copy this SpotTestType instance to an existing destination SpotTestType instance.
		/// </summary>
		/// <param name="aTarget">The target SpotTestType to copy the data to.</param>
		public void CopyTo( SpotTestType aTarget )
		{
			// Copies every property except Key, so the target keeps its identity, as when
			// SpotTestTypeCollection.SyncFrom updates an item in place.
			aTarget.BorderColor = BorderColor;
			aTarget.DefaultColor = DefaultColor;
			aTarget.Name = Name;
			aTarget.Shape = Shape;
			aTarget.ShortName = ShortName;
			aTarget.PredefinedUnit = PredefinedUnit;
			aTarget.CustomUnit = CustomUnit;
			aTarget.UseCustomUnit = UseCustomUnit;

			// The target's old items are cleared first, and each source item is cloned into a new
			// LegendItem, so afterwards the two instances share no legend objects.
			aTarget.LegendItems.Clear();
			foreach ( LegendItem item in LegendItems )
			{
				LegendItem copy = new LegendItem();
				item.CopyTo( copy );
				aTarget.LegendItems.Add( copy );
			}
		}

		#region IXmlSerializable
		public XmlSchema GetSchema()
		{
			return null;
		}

		/// <summary>
		/// Expects the reader on the start element that carries the Key attribute. It reads child
		/// elements until the SpotTestType end element and leaves the reader on that end element.
		/// </summary>
		public void ReadXml( XmlReader reader )
		{
			bool endReached = false;
			bool advanced = false;
			Key = reader.GetAttribute( "Key" );
			// Read is skipped when the previous case already moved the reader on. Names with no
			// case, such as the LegendItems wrapper, are simply passed over by Read.
			while ( advanced || reader.Read() )
			{
				string elementName = reader.Name;
				XmlNodeType nodeType = reader.NodeType;
				switch ( elementName )
				{
					case "Name":
						Name = reader.ReadElementContentAsString();
						break;

					case "ShortName":
						ShortName = reader.ReadElementContentAsString();
						break;

					case "DefaultColor":
						DefaultColor = Color.FromArgb( reader.ReadElementContentAsInt() );
						break;

					case "BorderColor":
						BorderColor = Color.FromArgb( reader.ReadElementContentAsInt() );
						break;

					case "CustomUnit":
						CustomUnit = reader.ReadElementContentAsString();
						break;

					case "UseCustomUnit":
						UseCustomUnit = reader.ReadElementContentAsBoolean();
						break;

					case "PredefinedUnit":
						// A value that does not parse leaves the current value, so after
						// construction Shape stays Circle and PredefinedUnit keeps its default.
						if ( Enum.TryParse( reader.ReadElementContentAsString(), out eUnit predefinedUnit ) )
						{
							PredefinedUnit = predefinedUnit;
						}
						break;

					case "Shape":
						if ( Enum.TryParse( reader.ReadElementContentAsString(), out SpotTestShape shape ) )
						{
							Shape = shape;
						}
						break;

					case "LegendItem":
						if ( reader.NodeType == XmlNodeType.Element )
						{
							LegendItem item = new LegendItem();
							item.ReadXml( reader );
							LegendItems.Add( item );
						}
						break;

					case "SpotTestType":
						if ( reader.NodeType == XmlNodeType.EndElement )
						{
							endReached = true;
						}
						break;
				}

				// ReadElementContentAs leaves the reader on the following node, which must not be
				// skipped by the next Read.
				advanced = reader.NodeType != nodeType || reader.Name != elementName;

				if ( endReached )
				{
					break;
				}
			}
		}

		public void WriteXml( XmlWriter writer )
		{
			writer.WriteAttributeString( "Key", Key );
			writer.WriteElementString( "Name", Name );
			writer.WriteElementString( "ShortName", ShortName );
			writer.WriteElementString( "DefaultColor", DefaultColor.ToArgb().ToString( CultureInfo.InvariantCulture ) );
			writer.WriteElementString( "BorderColor", BorderColor.ToArgb().ToString( CultureInfo.InvariantCulture ) );
			writer.WriteElementString( "CustomUnit", CustomUnit );
			// Written in lower case because ReadElementContentAsBoolean accepts true and false in
			// XML form but not True.
			writer.WriteElementString( "UseCustomUnit", UseCustomUnit.ToString().ToLowerInvariant() );
			writer.WriteElementString( "PredefinedUnit", PredefinedUnit.ToString() );
			writer.WriteElementString( "Shape", Shape.ToString() );

			// ReadXml ignores this wrapper and matches each inner LegendItem element.
			writer.WriteStartElement( "LegendItems" );
			foreach ( LegendItem item in LegendItems )
			{
				writer.WriteStartElement( "LegendItem" );
				item.WriteXml( writer );
				writer.WriteEndElement();
			}
			writer.WriteEndElement();
		}
		#endregion // IXmlSerializable

		/// <summary>
		/// Returns the fill color of the legend item whose threshold the value satisfies by the
		/// smallest gap. It returns DefaultColor when nothing matches or the list is empty.
		/// Example: with items at &gt;= 10 and &gt;= 20, a value of 25 gives gaps of 15 and 5, so
		/// the second item wins, while a value of 5 matches neither. When gaps are equal the
		/// earlier item wins, because the comparison is strict.
		/// </summary>
		public Color TranslateValueToColor( float value )
		{
			int indexOfClosestMatch = -1;
			float closestDistance = float.MaxValue;
			for ( int index = 0; index < LegendItems.Count; index++ )
			{
				LegendItem iterator = LegendItems[index];
				float distance = DistanceToThreshold( value, iterator.Threshold, iterator.StartComparison );
				if ( distance >= 0 && distance < closestDistance )
				{
					closestDistance = distance;
					indexOfClosestMatch = index;
				}
			}

			Color result = DefaultColor;
			if ( indexOfClosestMatch >= 0 )
			{
				result = LegendItems[indexOfClosestMatch].FillColor;
			}

			return result;
		}

		/// <summary>
		/// Returns the absolute gap when the comparison holds and -1 otherwise. An exact hit under
		/// an inclusive comparison gives 0, which still counts as a match. Unlisted comparisons,
		/// and NaN under every comparison, give -1.
		/// </summary>
		private static float DistanceToThreshold( float value, float threshold, Readers.eComparison comparison )
		{
			bool isMatch;
			switch ( comparison )
			{
				case Readers.eComparison.GreaterThan:
					isMatch = value > threshold;
					break;
				case Readers.eComparison.GreaterThanOrEqual:
					isMatch = value >= threshold;
					break;
				case Readers.eComparison.LessThan:
					isMatch = value < threshold;
					break;
				case Readers.eComparison.LessThanOrEqual:
					isMatch = value <= threshold;
					break;
				default:
					isMatch = false;
					break;
			}

			float distance = -1;
			if ( isMatch )
			{
				distance = System.Math.Abs( value - threshold );
			}

			return distance;
		}
		#endregion // Methods
	}
}
