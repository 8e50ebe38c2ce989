' File type IDs the readers give FileSource.MajorTypeID / MinorTypeID. Where a reader later uses
' the minor type as the file's coverage type, the value is that eCoverageType.

Friend Enum eFileType
    MachineFile = 1
End Enum

Friend Enum eMajorFileTypes
    ElevationMonitored = 1
End Enum

Friend Enum eMinorFileTypes
    AllPasses = eCoverageType.AllPasses
End Enum

Friend Enum eFileTypeMajor
    Compaction = 1
End Enum

Friend Enum eFileTypeMinor
    CompactionRollerVibeAmplitude = eCoverageType.RawData
End Enum

Friend Enum eRawFileMajorType
    Compaction = 1
End Enum

Friend Enum eRawFileMinorType
    Leica = 1
End Enum

Friend Enum eFileSourceMajorType
    GpsKinematicFile = 1
End Enum

Friend Enum eFileSourceMinorType
    Topcon = 1
End Enum

''' <summary>Leica compaction states, stored as eCompactionMode values.</summary>
Friend Enum eCompactorMode As Byte
    CompactingIdle = eCompactionMode.StaticMode
    Compacting = eCompactionMode.Vibratory
End Enum

Friend NotInheritable Class Globals
    Private Sub New()
    End Sub

    ''' <summary>Telvorix IC vibration states, stored as eCompactionMode values.</summary>
    Friend Enum eCompactionMode As Byte
        NotWorking = Readers.eCompactionMode.StaticMode
        TransportMode = Readers.eCompactionMode.StaticMode
        Active = Readers.eCompactionMode.Vibratory
    End Enum
End Class
