/*
 * Typed layer over AnalyserBase. Subclasses implement analyseData and return their own
 * ModuleDataBase subtype, and the sealed processData override sends the base class's processing
 * through that method. analyseDataSync calls analyseData directly and hands back the typed result.
 */
using TELVORIX.PaveIR.PPM.SDK.Data;
using TELVORIX.PaveIR.PPM.SDK.Modules;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    public abstract class AnalyserBase<ModuleData> : AnalyserBase where ModuleData : ModuleDataBase
    {
        /// <summary>
        /// The logger name includes the data type's short name, e.g.
        /// "Analyser&lt;TemperatureData&gt;" for a TemperatureData type.
        /// </summary>
        protected readonly NLog.Logger logger = NLog.LogManager.GetLogger("Analyser<" + typeof(ModuleData).Name + ">");

        public AnalyserBase(bool global)
            : base(global)
        {
        }

        protected sealed override ModuleDataBase processData(IDataAccess dataAccess, object[] args)
        {
            return analyseData(dataAccess, args);
        }

        protected abstract ModuleData analyseData(IDataAccess dataAccess, object[] args);

        public ModuleData analyseDataSync(IDataAccess dataAccess, object[] args)
        {
            return analyseData( dataAccess, args );
        }
    }
}
