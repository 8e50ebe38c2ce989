namespace Norrilia.Readers
{
    /// <summary>
    /// Lookup table kinds; None is zero so an unset value means no table.
    /// </summary>
    public enum eLookupTable
    {
        None = 0,
        Machine = 1,
        File = 2,
        DesignName = 3,
        SensorOffset = 4,
        SensorID = 5,

        // Names the readers use.
        Machines = Machine, MachineIDs = Machine, Equipment = Machine, MachineProfileShort = Machine,
        DesignNames = DesignName, Layers = DesignName, Workflow = DesignName,
        ImportedFile = File, MachineIDLookupTable = Machine, DesignIDLookupTable = DesignName, Datalot = DesignName,
        // Keys the WPF screens name (Norrilia.WPFContent); no reader produces them.
        CB1 = 200, CB2 = 201, ContractNumber = 202, DataGroupingGroup = 203, DataGroupingTitle = 204
    }
}
