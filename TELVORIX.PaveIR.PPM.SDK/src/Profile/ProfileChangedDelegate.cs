/*
 * Signature for profile-change notifications carrying ProfileChangedEventArgs.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK.Profile
{
    public delegate void ProfileChangedDelegate(Object sender, ProfileChangedEventArgs e);
}
