/*
 * Classifies a position as before, within or after a paver stop.
 */
namespace DraraRen.SDK.SegregationAnalysis
{
	enum ERelationToPaverStop
	{
		Before, Within, After
	}
}
