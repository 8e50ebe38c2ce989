namespace Norrilia.Readers
{
    /// <summary>ICMV type of the file</summary>
    public enum eICMVType
    {
        /// <summary>Undefined</summary>
        Undefined = 0,
        /// <summary>Stiffness for Ammann</summary>
        AmmannStiffness = 1,
        /// <summary>ICMV based on EVIB sensor</summary>
        BomagEVIB = 2,
        /// <summary>Machine Drum Acceleration</summary>
        CMV = 3,
        /// <summary>Cesmac Soil Stiffness</summary>
        CCV = 4,
        /// <summary>Huddleston Stiffness</summary>
        HMV = 5,
        /// <summary>Essential Value of Bump</summary>
        EDV = 6,
        /// <summary>EVIB based on A1 frequency</summary>
        DynapacEVIB1 = 7,
        /// <summary>EVIB based on A2 frequency</summary>
        DynapacEVIB2 = 8,
        /// <summary>Mobativ stiffness</summary>
        TelvorixCMV = 9
    }
}
