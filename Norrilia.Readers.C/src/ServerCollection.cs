/*
 * Keeps servers keyed by their Key and round-trips them through a Servers element that holds one
 * Server element for each entry.
 */
using System;
using System.Collections.ObjectModel;
using System.Xml;
using System.Xml.XPath;

namespace Norrilia.Readers
{
    public sealed class ServerCollection : KeyedCollection<string, ServerBase>
    {
        protected override string GetKeyForItem(ServerBase item)
        {
            if (item == null)
            {
                throw new ArgumentNullException("item");
            }
            return item.Key;
        }

        /// <summary>
        /// A null navigator is a no-op here, unlike Write, which throws on a null writer.
        /// </summary>
        public void Read(XPathNavigator xml)
        {
            if (xml == null)
            {
                return;
            }

            foreach (XPathNavigator elementItem in xml.Select("Server"))
            {
                ServerBase item;

                // A Server element without a Key attribute makes this line throw
                // NullReferenceException.
                var key = elementItem.SelectSingleNode("@Key").Value;

                // Already-registered typed servers, such as TelvorixServer, are reused so their
                // subclass keeps its state. Unknown keys become plain ServerBase instances.
                if (Contains(key))
                {
                    item = this[key];
                }
                else
                {
                    item = new ServerBase(key);
                    // Add throws if another item already has this key; the Contains check above
                    // rules that out for keys read from XML.
                    this.Add(item);
                }
                item.Read(elementItem);
            }
        }

        public void Write(XmlWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException(nameof(writer));
            }

            writer.WriteStartElement("Servers");
            writer.WriteAttributeString("Version", "1");

            foreach (var item in this)
            {
                item.Write(writer);
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Returns null instead of throwing when the key is absent; a null key still makes Contains
        /// throw ArgumentNullException.
        /// </summary>
        public ServerBase TryGetValue(string key)
        {
            if (Contains(key))
            {
                return this[key];
            }

            return null;
        }
    }
}
