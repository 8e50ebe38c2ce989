/*
 * Callback after an analysis, with the result, a validity flag and the data used.
 */
namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
	public delegate void AnalysisFinishedDelegate<AnalysisDataType>(AnalysisDataType data, bool validResult, IDataAccess dataAccess);
}
