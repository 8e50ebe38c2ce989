/*
 * Reads and writes a spatial reference system as an XML element holding Authority, Parameters,
 * WellKnownID and Unit. ReadSRS resolves the reference through KnownSpatialReferences, by ID when
 * WellKnownID is nonzero and by the Parameters text when it is zero, and returns null when the
 * element is absent. Elements at version 1 have their IDs passed through UpdateSpatialReferenceID1
 * first. WriteSRS always writes version 2, so a reference that is read once and saved again is not
 * remapped a second time.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using LORDATIX.GeoFramework;
using LORDATIX.Units;

namespace Norrilia.Readers
{
    internal static class ReaderUtils
    {
        public static SpatialReferenceSystem ReadSRS(XPathNavigator aoNavigator, String aName)
        {
            // liVersion is reused three times: it holds the version attribute, then the well-known
            // ID, then the unit number.
            Int32 liVersion;
            String lsAuthority;
            XPathNavigator loCode, loUnit;

            SpatialReferenceSystem loResult = null;

            if (aoNavigator == null)
            {
                throw new ArgumentNullException("aoNavigator");
            }

            loCode = aoNavigator.SelectSingleNode(aName);
            if (loCode != null)
            {
                // The version attribute and the Authority node must exist, and for versions 1 and
                // above so must WellKnownID; a missing node makes these reads throw
                // NullReferenceException.
                liVersion = loCode.SelectSingleNode("@version").ValueAsInt;
                lsAuthority = loCode.SelectSingleNode("Authority").Value;

                if (liVersion == 1)
                {
                    liVersion = loCode.SelectSingleNode("WellKnownID").ValueAsInt;
                    if (liVersion == 0)
                    {
                        loResult = KnownSpatialReferences.Find(lsAuthority, loCode.SelectSingleNode("Parameters").Value);
                    }
                    else
                    {
                        liVersion = UpdateSpatialReferenceID1(lsAuthority, liVersion);
                        // Example: a version 1 element with the authority checked by the remap and
                        // ID 103650 is looked up as 103651; when it is written back it carries
                        // version 2 and 103651, so the next read uses 103651 as is.
                        loResult = KnownSpatialReferences.Find(lsAuthority, liVersion);
                    }
                }
                else if (liVersion > 1)
                {
                    liVersion = loCode.SelectSingleNode("WellKnownID").ValueAsInt;
                    if (liVersion == 0)
                    {
                        loResult = KnownSpatialReferences.Find(lsAuthority, loCode.SelectSingleNode("Parameters").Value);
                    }
                    else
                    {
                        loResult = KnownSpatialReferences.Find(lsAuthority, liVersion);
                    }
                }

                // For version 0 or below no lookup happens, so loResult stays null and the Unit
                // check below changes nothing.
                loUnit = loCode.SelectSingleNode("Unit");
                if (loUnit != null)
                {
                    liVersion = loUnit.ValueAsInt;
                    // A zero unit, or one equal to the found system's unit, keeps that system; any
                    // other value wraps it in a new SpatialReferenceSystem with the unit replaced.
                    if (liVersion != 0 && loResult != null && (Int32)loResult.Unit != liVersion)
                    {
                        loResult = new SpatialReferenceSystem(loResult, (eUnit)liVersion);
                    }
                }
            }

            return loResult;
        }

        /// <summary>
        /// Prior to version 7.0.3.781 we were using incorrect the incorrect WKID for ESRI SRS.  If on an
        /// old dbtree we need to update this so the spatial references will read corectly.
        /// </summary>
        /// <param name="asAuthority"></param>
        /// <param name="aiID"></param>
        /// <returns></returns>
        public static int UpdateSpatialReferenceID1(String asAuthority, int aiID)
        {
            // Only this one authority string is remapped; every other authority gets the ID back
            // unchanged, as does any ID not listed.
            if (asAuthority == "ESRI")
            {
                // The cases permute IDs among themselves, for example 103650 to 103651 and 103653
                // back to 103650. Applying the remap twice therefore does not give back the
                // original ID, so it must run only once for each old element.
                switch (aiID)
                {
                    case 103650:
                        return 103651;
                    case 103651:
                        return 103652;
                    case 103652:
                        return 103653;
                    case 103653:
                        return 103650;
                    case 103675:
                        return 103678;
                    case 103676:
                        return 103679;
                    case 103677:
                        return 103680;
                    case 103681:
                        return 103676;
                    case 103682:
                        return 103675;
                    case 103683:
                        return 103677;
                    case 103678:
                        return 103681;
                    case 103679:
                        return 103682;
                    case 103680:
                        return 103683;
                    default:
                        break;
                }

                // 106300 is handled outside the switch and maps to 103600, which is not itself
                // remapped.
                if (aiID == 106300)
                {
                    return 103600;
                }
            }

            return aiID;
        }

        public static void WriteSRS(XmlWriter aoWriter, String aName, SpatialReferenceSystem aSRS)
        {
            if (aoWriter == null)
            {
                throw new ArgumentNullException("aoWriter");
            }

            // A null reference writes nothing, which ReadSRS reads back as null.
            if (aSRS != null)
            {
                aoWriter.WriteStartElement(aName);
                aoWriter.WriteAttributeString("version", "2");
                aoWriter.WriteElementString("Authority", aSRS.Authority);
                aoWriter.WriteElementString("Parameters", aSRS.Parameters);
                // WellKnownID is written with invariant formatting and Unit as the enum's integer
                // value, which matches the ValueAsInt reads in ReadSRS.
                aoWriter.WriteElementString("WellKnownID", aSRS.WellKnownID.ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
                aoWriter.WriteElementString("Unit", ((Int32)aSRS.Unit).ToString("d"));
                aoWriter.WriteEndElement();
            }
        }
    }
}
