/*
 * Holds a named, keyed set of SpotTestType items. DeepCopy keeps each item's key, so items in a
 * copy match their source by key, and SyncFrom uses this to update, remove and append items.
 * FindName looks items up by Name or ShortName and falls back to the entry keyed
 * SpotTestTypeID.Other.
 */
using System;
using System.Linq;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using LORDATIX;
using LORDATIX.Collections;

namespace Norrilia.Common
{
	public class SpotTestTypeCollection : IXmlSerializable
	{
		#region Properties
		public string Key { get; private set; }

		public string Name { get; set; }

		public string Comments { get; set; }

		public ObservableKeyedCollection<string, SpotTestType> Items { get; }
		#endregion // Properties

		#region Methods
		public SpotTestTypeCollection()
			:
			this( Utility.CreateGuidString() )
		{ }

		public SpotTestTypeCollection( string aKey )
		{
			Key = aKey;
			Name = "";
			Comments = "";

			Items = new ObservableKeyedCollection<string, SpotTestType>();
		}

		public SpotTestTypeCollection DeepCopy( bool aCreateNewKey )
		{
			SpotTestTypeCollection copy;

			if ( aCreateNewKey )
			{
				copy = new SpotTestTypeCollection();
			}
			else
			{
				copy = new SpotTestTypeCollection( Key );
			}

			copy.Name = Name;
			copy.Comments = Comments;

			foreach ( SpotTestType item in Items )
			{
				// Item keys are kept even when the set gets a new key, so a copy and its source
				// can still be synchronized item by item.
				SpotTestType itemCopy = item.DeepCopy( false );
				copy.Items.Add( itemCopy );
			}

			return copy;
		}

		/// <summary>
		/// Existing item objects are updated through CopyTo rather than replaced, and they keep
		/// their order. Items found only in the source are appended at the end, and Key is never
		/// changed.
		/// </summary>
		public void SyncFrom( SpotTestTypeCollection aSource )
		{
			Name = aSource.Name;
			Comments = aSource.Comments;

			for ( int index = 0; index < Items.Count; index++ )
			{
				SpotTestType foundSource;
				if ( aSource.Items.TryGetValue( Items[index].Key, out foundSource ) )
				{
					foundSource.CopyTo( Items[index] );
				}
				else
				{
					Items.RemoveAt( index );
					// Stepping back makes the item that shifted into this index get checked too.
					index--;
				}
			}

			foreach ( SpotTestType source in aSource.Items )
			{
				if ( !Items.Contains( source.Key ) )
				{
					SpotTestType copy = source.DeepCopy( false );
					Items.Add( copy );
				}
			}
		}

		public bool ContainsName( string aName )
		{
			bool contains = false;
			if ( !string.IsNullOrEmpty( aName ) )
			{
				contains = Items.Any( item => item.Name.Equals( aName, StringComparison.OrdinalIgnoreCase ) );
			}

			return contains;
		}

		/// <summary>
		/// Returns the first item, in collection order, whose Name or ShortName equals aName
		/// ignoring case; a null or empty name skips the search. With no match it returns the Other
		/// entry, or null if the set has none.
		/// </summary>
		public SpotTestType FindName( string aName )
		{
			SpotTestType result = null;
			if ( !string.IsNullOrEmpty( aName ) )
			{
				foreach ( SpotTestType item in Items )
				{
					if ( string.Equals( aName, item.Name, StringComparison.OrdinalIgnoreCase ) ||
						string.Equals( aName, item.ShortName, StringComparison.OrdinalIgnoreCase ) )
					{
						result = item;
						break;
					}
				}
			}

			if ( result == null )
			{
				Items.TryGetValue( SpotTestTypeID.Other, out result );
			}

			return result;
		}

		#region IXmlSerializable
		public XmlSchema GetSchema()
		{
			return null;
		}

		public void ReadXml( XmlReader reader )
		{
			bool endReached = false;

			// Notifications stay off while items are added. Items are appended to any that are
			// already present.
			Items.AllowNotifications = false;
			Key = reader.GetAttribute( "Key" );
			bool advanced = false;
			while ( advanced || reader.Read() )
			{
				// advanced records that ReadElementContentAsString already moved the reader to the
				// next node, so no extra Read is wanted. After a nested SpotTestType the reader
				// rests on that item's end element and needs the Read.
				advanced = false;
				switch ( reader.Name )
				{
					case "Name":
						Name = reader.ReadElementContentAsString();
						advanced = true;
						break;

					case "Comments":
						Comments = reader.ReadElementContentAsString();
						advanced = true;
						break;

					case "SpotTestType":
						SpotTestType item = new SpotTestType();
						item.ReadXml( reader );
						Items.Add( item );
						break;

					case "SpotTestTypeCollection":
						if ( reader.NodeType == XmlNodeType.EndElement )
						{
							endReached = true;
						}
						break;
				}

				if ( endReached )
				{
					break;
				}
			}
			Items.AllowNotifications = true;
		}

		public void WriteXml( XmlWriter writer )
		{
			writer.WriteAttributeString( "Key", Key );
			writer.WriteElementString( "Name", Name );
			writer.WriteElementString( "Comments", Comments );

			foreach ( SpotTestType item in Items )
			{
				writer.WriteStartElement( "SpotTestType" );
				item.WriteXml( writer );
				writer.WriteEndElement();
			}
		}
		#endregion // IXmlSerializable
		#endregion // Methods
	}
}
