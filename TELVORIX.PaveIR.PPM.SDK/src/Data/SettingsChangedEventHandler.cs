/*
 * Signature for settings-change callbacks carrying SettingsChangedEventArgs.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public delegate void SettingsChangedEventHandler(Object source, SettingsChangedEventArgs args);
}
