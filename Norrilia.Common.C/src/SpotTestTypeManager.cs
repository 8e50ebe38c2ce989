/*
 * Keeps spot test type sets keyed by each set's Key, and records which set is the default through
 * DefaultKey. CreateDefaults seeds a USCS set and an SI set built by the static
 * CreateDefaultSpotTestTypes, then picks the default from the current region's measurement system.
 * SyncFrom brings this manager in line with another, passing sets found in both to
 * SpotTestTypeCollection.SyncFrom. ReadXml and WriteXml store DefaultKey followed by one
 * SpotTestTypeCollection element per set.
 */
using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using LORDATIX.Units;

namespace Norrilia.Common
{
	/// <summary>
	/// Manages the spot test types stored using a keyed collection using a SpotTestTypeCollection.Key property as the key and maintains a default spot test types name.
	/// </summary>
	public sealed class SpotTestTypeManager : KeyedCollection<string, SpotTestTypeCollection>, IXmlSerializable
	{
		#region Properties
		/// <summary>
		/// A guid that identified the default spot test type collection key.
		/// </summary>
		public string DefaultKey { get; set; }

		/// <summary>
		/// A spot test type collection that is the default set of spot test types for the map.
		/// </summary>
		[XmlIgnore]
		public SpotTestTypeCollection DefaultTypes => this[DefaultKey];
		#endregion // Properties

		#region Methods
		/// <summary>
		/// Expects an empty manager, because the default is picked by position: index 0 is the USCS
		/// set added first and index 1 is the SI set.
		/// </summary>
		public void CreateDefaults()
		{
			SpotTestTypeCollection usCustomaryTypes = CreateDefaultSpotTestTypes( false );
			usCustomaryTypes.Name = "Norrilia defaults (USCS)";
			Add( usCustomaryTypes );

			SpotTestTypeCollection metricTypes = CreateDefaultSpotTestTypes( true );
			metricTypes.Name = "Norrilia defaults (SI)";
			Add( metricTypes );

			// Set the default key based on the region's system of measure.
			if ( RegionInfo.CurrentRegion.IsMetric )
			{
				DefaultKey = this[1].Key;
			}
			else
			{
				DefaultKey = this[0].Key;
			}
		}

		/// <summary>Gets the default spot test types, or creates spot test types with default values if none are found.</summary>
		public SpotTestTypeCollection CreateDefaultSpotTestTypes()
		{
			// When no set has DefaultKey as its key, a new set for the current region is built and
			// returned but not added to the manager.
			if ( !TryGetValue( DefaultKey, out SpotTestTypeCollection result ) )
			{
				result = CreateDefaultSpotTestTypes( RegionInfo.CurrentRegion.IsMetric );
			}

			return result;
		}

		/// <summary>Create a spot test types with default values.</summary>
		/// <param name="aMetric">True to use metric defaults, false for US English defaults.</param>
		public static SpotTestTypeCollection CreateDefaultSpotTestTypes( bool aMetric )
		{
			// Each call builds a new set with a new key, holding one item per SpotTestTypeID key.
			// Percent types and the two % Gmm density types are the same in both systems. The
			// others switch units, for example Deflection is Millimeter for SI and Inch for USCS,
			// and DCP Index is mm/blow or in/blow.
			SpotTestTypeCollection result = new SpotTestTypeCollection();
			SpotTestType item;

			item = new SpotTestType( SpotTestTypeID.CaliforniaBearingRatio );
			item.Name = "California bearing ratio";
			item.ShortName = "CBR";
			item.PredefinedUnit = eUnit.Percent;
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.Deflection );
			item.Name = "Deflection";
			item.ShortName = "Deflection";
			if ( aMetric )
			{
				item.PredefinedUnit = eUnit.Millimeter;
			}
			else
			{
				item.PredefinedUnit = eUnit.Inch;
			}
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.Density );
			item.Name = "Density";
			item.ShortName = "Density";
			if ( aMetric )
			{
				item.PredefinedUnit = eUnit.KilogramPerCubicMeter;
			}
			else
			{
				item.PredefinedUnit = eUnit.PoundPerCubicFoot;
			}
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.DensityCores );
			item.Name = "Density - cores";
			item.ShortName = "Density - cores";
			item.UseCustomUnit = true;
			item.CustomUnit = "% Gmm";
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.DensityNuclearGauge );
			item.Name = "Density - nuclear gauge";
			item.ShortName = "Density - NDG";
			item.UseCustomUnit = true;
			item.CustomUnit = "% Gmm";
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.DensitySandCone );
			item.Name = "Density - sand cone";
			item.ShortName = "Density - sand cone";
			if ( aMetric )
			{
				item.PredefinedUnit = eUnit.GramPerCubicCentimeter;
			}
			else
			{
				item.PredefinedUnit = eUnit.PoundPerCubicFoot;
			}
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.DynamicConePenetrationIndex );
			item.Name = "DCP Index";
			item.ShortName = "DCP Index";
			item.UseCustomUnit = true;
			if ( aMetric )
			{
				item.CustomUnit = "mm/blow";
			}
			else
			{
				item.CustomUnit = "in/blow";
			}
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.LayerModuli );
			item.Name = "Layer moduli";
			item.ShortName = "Layer moduli";
			if ( aMetric )
			{
				item.PredefinedUnit = eUnit.MegaPascal;
			}
			else
			{
				item.PredefinedUnit = eUnit.PoundPerSquareInch;
			}
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.MoistureContent );
			item.Name = "Moisture content";
			item.ShortName = "Moisture";
			item.PredefinedUnit = eUnit.Percent;
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.MoistureContentNuclearGauge );
			item.Name = "Moisture content - nuclear gauge";
			item.ShortName = "Moisture - NDG";
			item.PredefinedUnit = eUnit.Percent;
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.MoistureContentOvenDry );
			item.Name = "Moisture content - oven dry";
			item.ShortName = "Moisture - oven dry";
			item.PredefinedUnit = eUnit.Percent;
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.MoistureContentSpeedy );
			item.Name = "Moisture content - speedy";
			item.ShortName = "Moisture - speedy";
			item.PredefinedUnit = eUnit.Percent;
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.RelativeMoistureContent );
			item.Name = "Relative moisture content";
			item.ShortName = "Relative moisture";
			item.PredefinedUnit = eUnit.Percent;
			result.Items.Add( item );

			item = new SpotTestType( SpotTestTypeID.TemperatureSurface );
			item.Name = "Temperature - surface";
			item.ShortName = "Temperature - surface";
			if ( aMetric )
			{
				item.PredefinedUnit = eUnit.DegreeCelsius;
			}
			else
			{
				item.PredefinedUnit = eUnit.DegreeFahrenheit;
			}
			result.Items.Add( item );

			// Add the other type last so that it shows up at the bottom of lists.
			item = new SpotTestType( SpotTestTypeID.Other );
			item.Name = "Other";
			item.ShortName = "Other";
			result.Items.Add( item );

			return result;
		}

		/// <summary>
		/// Linear search comparing each set's Key with ==; when nothing matches it returns false
		/// and sets value to null.
		/// </summary>
		public bool TryGetValue( string aoKey, out SpotTestTypeCollection value )
		{
			value = this.SingleOrDefault( item => item.Key == aoKey );
			return value != null;
		}

		/// <summary>
		/// Matches set names only, ignoring case; a null or empty name gives false.
		/// </summary>
		public bool ContainsName( string aName )
		{
			bool contains = false;
			if ( !string.IsNullOrEmpty( aName ) )
			{
				contains = this.Any( item => item.Name.Equals( aName, StringComparison.OrdinalIgnoreCase ) );
			}

			return contains;
		}

		protected override string GetKeyForItem( SpotTestTypeCollection item )
		{
			return item.Key;
		}

		public void SyncFrom( SpotTestTypeManager aSource )
		{
			// DefaultKey is copied as is. Sets found in both managers are updated in place, sets
			// missing from the source are removed, and sets only in the source are appended as
			// deep copies that keep their keys.
			DefaultKey = aSource.DefaultKey;

			for ( int index = 0; index < Count; index++ )
			{
				if ( aSource.TryGetValue( this[index].Key, out SpotTestTypeCollection foundSource ) )
				{
					this[index].SyncFrom( foundSource );
				}
				else
				{
					// RemoveAt also removes the set's key from the key lookup.
					// Step back so that the shifted item is still visited.
					RemoveAt( index );
					index--;
				}
			}

			foreach ( SpotTestTypeCollection source in aSource )
			{
				if ( !Contains( source.Key ) )
				{
					SpotTestTypeCollection copy = source.DeepCopy( false );
					Add( copy );
				}
			}
		}

		#region IXmlSerializable
		public XmlSchema GetSchema()
		{
			return null;
		}

		public void ReadXml( XmlReader reader )
		{
			// A subtree reader keeps this loop from reading past the current element. The first
			// Read lands on the wrapper element itself, which, like any unknown or non-element
			// node, falls to the default branch and is stepped over.
			XmlReader subtree = reader.ReadSubtree();
			subtree.Read();
			while ( !subtree.EOF )
			{
				switch ( subtree.NodeType == XmlNodeType.Element ? reader.Name : string.Empty )
				{
					case "DefaultKey":
						DefaultKey = subtree.ReadElementContentAsString();
						break;

					case "SpotTestTypeCollection":
						SpotTestTypeCollection item = new SpotTestTypeCollection();
						// The nested ReadXml stops on the set's end element, which the next pass
						// sends to the default branch.
						item.ReadXml( subtree );
						// Sets are added to whatever the manager already holds, and Add throws
						// when a set's key is already present.
						Add( item );
						break;

					default:
						subtree.Read();
						break;
				}
			}

			// Closing the subtree leaves the original reader on the wrapper's end element. The
			// following Read moves past it, so the caller carries on after this element.
			subtree.Close();
			reader.Read();
		}

		public void WriteXml( XmlWriter writer )
		{
			writer.WriteElementString( "DefaultKey", DefaultKey );

			foreach ( SpotTestTypeCollection item in this )
			{
				writer.WriteStartElement( "SpotTestTypeCollection" );
				item.WriteXml( writer );
				writer.WriteEndElement();
			}
		}
		#endregion // IXmlSerializable
		#endregion // Methods
	}
}
