/*
 * Carries no data of its own beyond what EventArgs provides.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
    public class ProjectChangedEventArgs : EventArgs
    {
    }
}
