/*
 * Numbers machine makers for the readers. Zero is Undefined, and the named makers skip 3, 6, 13
 * and 15 to 19. One alias shares value 5, so a cast from an unlisted number yields an unnamed
 * value rather than an error.
 */
namespace Norrilia.Readers
{
    /// <summary>Machine Type</summary>
    public enum eMachineType
    {
        /// <summary>Undefined</summary>
        Undefined = 0,
        /// <summary>Bomag</summary>
        Bomag = 1,
        /// <summary>Sakai</summary>
        Sakai = 2,
        /// <summary>Caterpillar</summary>
        Caterpillar = 4,
        /// <summary>Brimeto</summary>
        Brimeto = 5,
        /// <summary>Hamm</summary>
        HAMM = 7,
        /// <summary>Telvorix</summary>
        Telvorix = 8,
        /// <summary>Volvo</summary>
        Volvo = 9,
        /// <summary>Dynapac</summary>
        Dynapac = 10,
        /// <summary>Ames</summary>
        Ames = 11,
        /// <summary>Topcon</summary>
        Topcon = 12,
        /// <summary>Leica</summary>
        Leica = 14,

        // Names the readers use.
        Trimble = Brimeto,
        /// <summary>
        /// Values after the 20 count up by one, giving 21 for the next member. Inserting a member
        /// anywhere in this run shifts every later value.
        /// </summary>
        ElectricBatchPlant = 20, BlueFleet, CTMS, DigiCone, Dodge, Echo, GCS900, Sitewatch, SVETA,
        /// <summary>
        /// These three take 29, 30 and 31.
        /// </summary>
        CompressorTruck, ElectricDrillingRig, ExternalFiles
    }
}
