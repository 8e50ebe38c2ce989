/*
 * Stores application preferences and a flat list of plugin settings. Each setting is named "<full
 * type name>.<property name>" and keeps its value in one of four typed slots.
 * PersistPluginProperties uses reflection to read a plugin object's primitive properties that
 * carry PersistAsPluginUserSettingAttribute, and upserts them into the list by name.
 * LoadPluginProperties writes matching entries back onto an object, picking the slot by each
 * property's type. Names go the type's full name first, so settings from objects of different
 * types stay apart.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TELVORIX.PaveIR.PPM.SDK.Profile;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    /// <summary>
    /// Marker with no members. It can be placed once on a property and is what
    /// PersistPluginProperties looks for.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property,AllowMultiple=false)]
    public class PersistAsPluginUserSettingAttribute : Attribute
    {        
    }

    /// <summary>
    /// Only the slot that matches the persisted property's type is filled. The other slots keep
    /// their defaults.
    /// </summary>
    public class PluginUserPreferenceSetting{
        public string Name{ get; set; }
        public long IntValue{ get; set; }
        public double DoubleValue{ get; set; }
        public bool BoolValue{ get; set; }
        public string StringValue{ get; set; }
    }

    public class UserPreferences{
        private List<PluginUserPreferenceSetting> _pluginSettings = new List<PluginUserPreferenceSetting>();

        public List<PluginUserPreferenceSetting> PluginSettings{
            get { return _pluginSettings;}
            set { _pluginSettings = value; }
        }

        public double LengthIgnoredBeforePaverStop { get; set; }//ms before paver stop dissolves
        public double LengthIgnoredAfterPaverStop { get; set; }//ms after paver stop dissolves

        public int PaverStopThreshold { get; set; } //Пороговое значение в мс, определяющее из интервалов стояния одна остановка или нет
        public bool StartWindowMaximzed { get; set; }
                
        

        public void LoadPluginProperties(object pluginDataObject) {
            Type type = pluginDataObject.GetType();
            string typeName = type.FullName;
            foreach (var entry in _pluginSettings.Where(x => x.Name.StartsWith(typeName)).ToList()) {
                // The property name is the text after the last dot, matching the name
                // PersistPluginProperties builds. Entries naming a property the type does not have
                // are skipped.
                string propertyName = entry.Name.Split('.').Last();
                var property = type.GetProperty(propertyName);
                // Properties of types not handled below are silently left unchanged. For integer
                // types the stored long goes through Convert.ChangeType, which throws
                // OverflowException if the value does not fit, for example 300 into a byte.
                if (property != null) {
                    if (property.PropertyType == typeof(bool))
                        property.SetValue(pluginDataObject, entry.BoolValue, null);
                    else if (property.PropertyType == typeof(string))
                        property.SetValue(pluginDataObject, entry.StringValue, null);
                    else if (property.PropertyType == typeof(float))
                        property.SetValue(pluginDataObject, (float)entry.DoubleValue, null);
                    else if (property.PropertyType == typeof(double))
                        property.SetValue(pluginDataObject, entry.DoubleValue, null);
                    else if(IsIntType(property.PropertyType))
                        property.SetValue(pluginDataObject, Convert.ChangeType(entry.IntValue, property.PropertyType), null);
                }
            }
        }

        public void PersistPluginProperties(object pluginDataObject) {
            Type type = pluginDataObject.GetType();
            foreach (var property in type.GetProperties()) {
                // Non-primitive properties are skipped.
                if (!property.PropertyType.IsPrimitive)
                    continue;
                // Properties without the marker attribute are skipped; inherited attributes are
                // also searched.
                if (property.GetCustomAttributes(typeof(PersistAsPluginUserSettingAttribute), true).Length == 0)
                    continue;
                PluginUserPreferenceSetting setting = new PluginUserPreferenceSetting();
                setting.Name = type.FullName + "." + property.Name;
                // A marked primitive property of a type not handled here, such as char, reaches
                // the throw and stops persisting the rest of the object.
                if (property.PropertyType == typeof(string))
                    setting.StringValue = (string)property.GetValue(pluginDataObject, null);
                else if (property.PropertyType == typeof(bool))
                    setting.BoolValue = (bool)property.GetValue(pluginDataObject, null);
                else if (property.PropertyType == typeof(float))
                    setting.DoubleValue = Convert.ToDouble(property.GetValue(pluginDataObject, null));
                else if (property.PropertyType == typeof(double))
                    setting.DoubleValue = (double)property.GetValue(pluginDataObject, null);
                else if (IsIntType(property.PropertyType))
                    setting.IntValue = Convert.ToInt64(property.GetValue(pluginDataObject, null));
                else
                    throw new Exception("Unknown data Type for Plugin Property persistence: " + setting.Name);
                // Upserts by name, so persisting the same object twice does not duplicate entries.
                AddSettingToList(setting);
            }
        }

        /// <summary>
        /// Accepts exactly the eight signed and unsigned integer types from sbyte to ulong. char is
        /// not counted.
        /// </summary>
        private bool IsIntType(Type propertyType) {
            if (propertyType == typeof(sbyte))
                return true;
            if (propertyType == typeof(byte))
                return true;
            if (propertyType == typeof(short))
                return true;
            if (propertyType == typeof(ushort))
                return true;
            if (propertyType == typeof(int))
                return true;
            if (propertyType == typeof(uint))
                return true;
            if (propertyType == typeof(long))
                return true;
            if (propertyType == typeof(ulong))
                return true;
            return false;
        }

        /// <summary>
        /// Linear search by name. On a match all four slots are overwritten from the new setting,
        /// so the unused slots go back to their defaults.
        /// </summary>
        private void AddSettingToList(PluginUserPreferenceSetting setting) {
            foreach (var entry in _pluginSettings) {
                if (entry.Name == setting.Name) {
                    entry.BoolValue = setting.BoolValue;
                    entry.StringValue = setting.StringValue;
                    entry.IntValue = setting.IntValue;
                    entry.DoubleValue = setting.DoubleValue;
                    return;
                }
            }
            _pluginSettings.Add(setting);
        }
    }
}
