/*
 * Per-sensor tallies of readings on and off the mat; both arrays take the constructor's length and
 * are exposed so callers increment elements in place.
 */
namespace DraraRen.SDK.SegregationAnalysis
{
	public class ProfileCounts
	{
		private int[] onMat;
		private int[] offMat;
		public int SensorMinSpotsOnMat;
		public int SensorMaxSpotsOffMat;

		public ProfileCounts(int count)
		{
			onMat = new int[count];
			offMat = new int[count];
		}

		public int[] OnMat { get { return onMat; } }
		public int[] OffMat { get { return offMat; } }
	}
}
