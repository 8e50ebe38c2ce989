/*
 * Kinds of paving events, with project start and stop.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
    public enum PaveEventEnumeration
    {
        Unspecific = 0,
        ProjectStarted = 1,
        ProjectStopped = 2
    }
}
