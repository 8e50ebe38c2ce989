/*
 * Holds lookup tables keyed by eLookupTable in two layers: a shared layer that can be handed from
 * one instance to another, and a local layer for each instance. Lookups try the local layer first
 * and fall back to the shared one, so a local table with the same key hides the shared table.
 * Tables must be registered with Add before Read can fill them, because Read only adds items to
 * tables already present in the chosen layer. Write emits either or both layers as Table and Item
 * elements.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using System.Xml.XPath;
using LORDATIX;
using Norrilia.Languages;

namespace Norrilia.Readers
{
    public sealed class LookupTables
    {
        /// <summary>
        /// The shared layer; it is the only layer the copying constructor carries over to a new
        /// instance.
        /// </summary>
        private Dictionary<eLookupTable, DynamicTable> SharedItems { get; } = new Dictionary<eLookupTable, DynamicTable>();

        private Dictionary<eLookupTable, DynamicTable> Items { get; } = new Dictionary<eLookupTable, DynamicTable>();

        public LookupTables()
        {
        }

        /// <summary>
        /// Takes over the shared entries of another instance as this one's shared layer; that
        /// instance's local tables are not carried over, and a null argument leaves both layers
        /// empty.
        /// </summary>
        public LookupTables(LookupTables aoSharedTables)
        {
            if (aoSharedTables != null)
            {
                foreach (var loItem in aoSharedTables.SharedItems)
                {
                    SharedItems.Add(loItem.Key, loItem.Value);
                }
            }
        }

        /// <summary>
        /// Returns null when neither layer has the table.
        /// </summary>
        /// <remarks>An indexer named Item, so callers can write both LookupTables(x) and LookupTables.Item(x).</remarks>
        public DynamicTable this[eLookupTable aiValue]
        {
            get
            {
                DynamicTable loResult;
                // A local hit returns at once; on a miss, TryGetValue on the shared layer leaves
                // loResult null when that layer lacks the key as well.
                if (!Items.TryGetValue(aiValue, out loResult))
                {
                    //if it is not in the local list check the built-in list
                    SharedItems.TryGetValue(aiValue, out loResult);
                }
                return loResult;
            }
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException when the key is already in the chosen layer, so
        /// a table can be registered once per layer, though the same key may sit in both layers.
        /// </summary>
        public void Add(eLookupTable aiValue, DynamicTable aoItem, Boolean abIsShared)
        {
            if (abIsShared)
            {
                SharedItems.Add(aiValue, aoItem);
            }
            else
            {
                Items.Add(aiValue, aoItem);
            }
        }

        /// <summary>
        /// Reads the lookup tables from an XML file.
        /// </summary>
        public void Read(XPathNavigator aoNavigator, Boolean abUseShared)
        {
            if (aoNavigator == null)
            {
                throw new ArgumentNullException("aoNavigator");
            }

            Dictionary<eLookupTable, DynamicTable> loDict;
            if (abUseShared)
            {
                loDict = SharedItems;
            }
            else
            {
                loDict = Items;
            }

            // Each Table element's ID attribute must name an eLookupTable member or give its
            // number, or Enum.Parse throws; a Table whose key is not registered in the chosen
            // layer is skipped along with its items.
            foreach (XPathNavigator poNav in aoNavigator.Select("Table"))
            {
                var wiTable = (eLookupTable)Enum.Parse(typeof(eLookupTable), poNav.SelectSingleNode("@ID").Value);

                DynamicTable woTable;
                if (loDict.TryGetValue(wiTable, out woTable))
                {
                    foreach (XPathNavigator poItem in poNav.Select("Item"))
                    {
                        var xsText = poItem.SelectSingleNode("@Text").Value;

                        // Some of the values are blank so we need to populate them when we can.
                        if (string.IsNullOrEmpty(xsText))
                        {
                            xsText = Strings.NoneItem;
                        }

                        // Item IDs must parse as integers, otherwise ValueAsInt throws partway
                        // through the read and leaves earlier items in place.
                        woTable.Add(poItem.SelectSingleNode("@ID").ValueAsInt, xsText);
                    }
                }
            }
        }

        public void Write(XmlWriter aoWriter, Boolean abIncludeShared, Boolean abIncludeLocal)
        {
            if (aoWriter == null)
            {
                throw new ArgumentNullException("aoWriter");
            }

            aoWriter.WriteStartElement("LookupTables");
            aoWriter.WriteAttributeString("Version", "1");

            if (abIncludeShared)
            {
                foreach (DynamicTable loTable in SharedItems.Values)
                {
                    aoWriter.WriteStartElement("Table");
                    // The ID comes from the table's own ID property, not from the key it was added
                    // under; Read later parses this number back with Enum.Parse.
                    aoWriter.WriteAttributeString("ID", loTable.ID.ToString(CultureInfo.InvariantCulture));

                    foreach (KeyValuePair<int, string> loValue in loTable)
                    {
                        aoWriter.WriteStartElement("Item");
                        aoWriter.WriteAttributeString("ID", loValue.Key.ToString(CultureInfo.InvariantCulture));
                        aoWriter.WriteAttributeString("Text", loValue.Value);
                        aoWriter.WriteEndElement();
                    }

                    aoWriter.WriteEndElement();
                }
            }

            // When both flags are set and a key exists in both layers, two Table elements with
            // that ID are written, the shared one first.
            if (abIncludeLocal)
            {
                foreach (DynamicTable loTable in Items.Values)
                {
                    aoWriter.WriteStartElement("Table");
                    aoWriter.WriteAttributeString("ID", loTable.ID.ToString(CultureInfo.InvariantCulture));

                    foreach (KeyValuePair<int, string> loValue in loTable)
                    {
                        aoWriter.WriteStartElement("Item");
                        aoWriter.WriteAttributeString("ID", loValue.Key.ToString(CultureInfo.InvariantCulture));
                        aoWriter.WriteAttributeString("Text", loValue.Value);
                        aoWriter.WriteEndElement();
                    }

                    aoWriter.WriteEndElement();
                }
            }

            aoWriter.WriteEndElement();
        }
    }
}
