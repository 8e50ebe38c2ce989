/*
 * Holds per-project report and diagram settings: the set of channel names to leave out of the
 * report, whether the average channel is printed, and min/max ranges per diagram keyed by name.
 * Every setter raises OnUserSettingsChanged. ClearDiagramRange raises it only when an entry was
 * removed. The DefaultModules overloads turn the enum value into its name through string
 * concatenation and then use the same string-keyed store.
 */
using System;
using System.Collections.Generic;
using TELVORIX.PaveIR.PPM.SDK.Modules;
using System.Linq;

namespace TELVORIX.PaveIR.PPM.SDK.Data {
    /// <summary>
    /// Immutable min/max range for one diagram, set only through the constructor.
    /// </summary>
    public class DiagramRangeSetting{
        private String _name;
        private Double _min;
        private Double _max;
        public String DiagramName { get{ return _name; } }
        public Double MinValue { get{ return _min; } }
        public Double MaxValue { get{ return _max; } }

        public DiagramRangeSetting(String name, Double min, Double max){
            _name = name;
            _min = min;
            _max = max;
        }
    }

    public class ProjectUserSettings {
        private List<String> _channelsToBeIgnoredInReport = new List<String>();
        private Dictionary<String, DiagramRangeSetting> _diagramRangeSettings = new Dictionary<String, DiagramRangeSetting>();

        public event EventHandler OnUserSettingsChanged;

        private bool _isAverageChannelPrintedInReport;

        public bool IsAverageChannelPrintedInReport {
            get { return _isAverageChannelPrintedInReport; }
            set {
                _isAverageChannelPrintedInReport = value;
                FireSettingsChanged();
            }
        }

        /// <summary>
        /// A channel is printed unless it is listed, so names that were never set, including null,
        /// count as printed.
        /// </summary>
        public bool IsChannelPrintedInReport(String channelName) {
            return !_channelsToBeIgnoredInReport.Contains(channelName);
        }

        /// <summary>
        /// The Contains checks keep the ignore list free of duplicates. The change event fires even
        /// when the call changed nothing.
        /// </summary>
        public void SetChannelIsPrintedInReport(String channelName, bool isPrinted) {
            if (!isPrinted && !_channelsToBeIgnoredInReport.Contains(channelName)) {
                _channelsToBeIgnoredInReport.Add(channelName);
            }

            if (isPrinted && _channelsToBeIgnoredInReport.Contains(channelName)) {
                _channelsToBeIgnoredInReport.Remove(channelName);
            }
            FireSettingsChanged();
        }

        /// <summary>
        /// Returns a new array each time, so changes to it do not reach the settings.
        /// </summary>
        public String[] ChannelsIgnoredInReport {
            get { return _channelsToBeIgnoredInReport.ToArray(); }
        }

        private void FireSettingsChanged(){
            if(OnUserSettingsChanged != null){
                OnUserSettingsChanged(this, EventArgs.Empty);
            }
        }

        public void ClearDiagramRange(String name){
            if(_diagramRangeSettings.ContainsKey(name)){
                _diagramRangeSettings.Remove(name);
                FireSettingsChanged();
            }
        }

        public void ClearDiagramRange(DefaultModules module){
            // Concatenating with "" gives the enum's name, so module and string overloads address
            // the same entry.
            ClearDiagramRange(module+"");
        }

        public void SetDiagramRange(String name, Double min, Double max) {            
            // The indexer replaces any existing range for the same name rather than throwing.
            _diagramRangeSettings[name] = new DiagramRangeSetting(name, min, max);
            FireSettingsChanged();
        }

        public void SetDiagramRange(DefaultModules module, Double min, Double max) {
            SetDiagramRange(module + "", min, max);
        }

        /// <summary>
        /// Returns null for a name that has no stored range.
        /// </summary>
        public DiagramRangeSetting GetDiagramRangeSetting(String name){
            if(!_diagramRangeSettings.ContainsKey(name)){
                return null;
            }
            return _diagramRangeSettings[name];
        }

        public DiagramRangeSetting GetDiagramRangeSetting(DefaultModules module) {
            return GetDiagramRangeSetting(module + "");
        }

        public DiagramRangeSetting[] DiagramRangeSettings{
            get { return _diagramRangeSettings.Values.ToArray(); }
        }
    }
}
