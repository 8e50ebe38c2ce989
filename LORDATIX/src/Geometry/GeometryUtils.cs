using System;
using System.Collections.Generic;

namespace LORDATIX.Geometry
{
	/// <summary>A sequence of 2D coordinates.</summary>
	public interface I2DCoordinateSequenceDouble
	{
		int Count { get; }

		double GetX(int aiIndex);

		double GetY(int aiIndex);
	}

	/// <summary>Coordinates held in two parallel arrays.</summary>
	public class ArrayCoordinateSequenceDouble : I2DCoordinateSequenceDouble
	{
		private readonly double[] mX;
		private readonly double[] mY;

		public ArrayCoordinateSequenceDouble(double[] afX, double[] afY)
		{
			if (afX == null) throw new ArgumentNullException(nameof(afX));
			if (afY == null) throw new ArgumentNullException(nameof(afY));
			if (afX.Length != afY.Length) throw new ArgumentException("X and Y differ in length.", nameof(afY));
			this.mX = afX;
			this.mY = afY;
		}

		public int Count => this.mX.Length;

		public double GetX(int aiIndex) => this.mX[aiIndex];

		public double GetY(int aiIndex) => this.mY[aiIndex];
	}

	/// <summary>Coordinates held as points.</summary>
	public class PointCoordinateSequenceDouble : I2DCoordinateSequenceDouble
	{
		private readonly PointD[] mPoints;

		public PointCoordinateSequenceDouble(PointD[] aoPoints)
		{
			this.mPoints = aoPoints ?? throw new ArgumentNullException(nameof(aoPoints));
		}

		public int Count => this.mPoints.Length;

		public double GetX(int aiIndex) => this.mPoints[aiIndex].X;

		public double GetY(int aiIndex) => this.mPoints[aiIndex].Y;
	}

	/// <summary>A point found on a path: the point and the index of the segment it lies on.</summary>
	public class PointOnPathInfo
	{
		public PointD Point { get; set; } = PointD.Invalid;

		public int SegmentIndex { get; set; } = -1;

		/// <summary>Direction of the path's segment at the point, in radians from the X axis.</summary>
		public double Angle { get; set; }
	}

	/// <summary>The point of a segment closest to a given point.</summary>
	public class ClosestPointStats
	{
		public PointD Intersection { get; set; } = PointD.Invalid;

		/// <summary>Distance from the given point to the intersection.</summary>
		public double Distance { get; set; } = double.NaN;

	}

	/// <summary>The segment of a path closest to a given point.</summary>
	public class ClosestSegmentStats
	{
		public int StartIndex { get; set; } = -1;

		public int StopIndex { get; set; } = -1;

		public ClosestPointStats ClosestPointStats { get; set; } = new ClosestPointStats();

		/// <summary>Distance from the segment's start point to the intersection.</summary>
		public double IntersectionDistanceFromStart { get; set; }
	}

	/// <summary>Plane geometry on lines and paths.</summary>
	public static class GeometryUtils
	{
		public static double LineLength(double afX1, double afY1, double afX2, double afY2)
		{
			double lfDX = afX2 - afX1, lfDY = afY2 - afY1;
			return System.Math.Sqrt(lfDX * lfDX + lfDY * lfDY);
		}

		public static double LineLength(PointD aoFrom, PointD aoTo) => LineLength(aoFrom.X, aoFrom.Y, aoTo.X, aoTo.Y);

		/// <summary>
		/// The part of the path between the points closest to start and stop: the start point, the
		/// vertices between them and the stop point (reversed when stop lies before start).
		/// With abClosed the segment from the last vertex back to the first counts too.
		/// </summary>
		public static PointD[] CreateSubPath(double[] afPathX, double[] afPathY, double afStartX, double afStartY, double afStopX, double afStopY, bool abClosed)
		{
			ClosestSegmentStats loStart = ClosestSegmentToPoint(afStartX, afStartY, afPathX, afPathY, abClosed);
			ClosestSegmentStats loStop = ClosestSegmentToPoint(afStopX, afStopY, afPathX, afPathY, abClosed);
			if (loStart.StartIndex < 0 || loStop.StartIndex < 0) return new PointD[0];
			bool lbReverse = loStop.StartIndex < loStart.StartIndex ||
				(loStop.StartIndex == loStart.StartIndex && loStop.IntersectionDistanceFromStart < loStart.IntersectionDistanceFromStart);
			if (lbReverse) { var loSwap = loStart; loStart = loStop; loStop = loSwap; }
			var loPath = new List<PointD> { loStart.ClosestPointStats.Intersection };
			for (int i = loStart.StartIndex + 1; i <= loStop.StartIndex; i++) loPath.Add(new PointD(afPathX[i], afPathY[i]));
			loPath.Add(loStop.ClosestPointStats.Intersection);
			if (lbReverse) loPath.Reverse();
			return loPath.ToArray();
		}

		public static double LineLengthDouble(double afX1, double afY1, double afX2, double afY2) => LineLength(afX1, afY1, afX2, afY2);

		public static double PathLength(double[] afX, double[] afY)
		{
			double lfLength = 0.0;
			for (int i = 1; i < afX.Length; i++) lfLength += LineLength(afX[i - 1], afY[i - 1], afX[i], afY[i]);
			return lfLength;
		}

		public static double PathLength(PointD[] aoPath) => aoPath.Length == 0 ? 0.0 : PathLength(aoPath, 0, aoPath.Length - 1);

		/// <summary>Length of the path from vertex start to vertex stop.</summary>
		public static double PathLength(PointD[] aoPath, int aiStart, int aiStop)
		{
			double lfLength = 0.0;
			for (int i = aiStart + 1; i <= aiStop; i++) lfLength += LineLength(aoPath[i - 1].X, aoPath[i - 1].Y, aoPath[i].X, aoPath[i].Y);
			return lfLength;
		}

		/// <summary>Adds points so that no segment is longer than the spacing; the vertices stay.</summary>
		public static Tuple<double[], double[]> UpsamplePath(double[] afX, double[] afY, double afSpacing)
		{
			var loX = new List<double>(afX.Length);
			var loY = new List<double>(afY.Length);
			for (int i = 0; i < afX.Length; i++)
			{
				if (i > 0)
				{
					int liParts = (int)System.Math.Ceiling(LineLength(afX[i - 1], afY[i - 1], afX[i], afY[i]) / afSpacing);
					for (int j = 1; j < liParts; j++)
					{
						double lfT = (double)j / liParts;
						loX.Add(afX[i - 1] + (afX[i] - afX[i - 1]) * lfT);
						loY.Add(afY[i - 1] + (afY[i] - afY[i - 1]) * lfT);
					}
				}
				loX.Add(afX[i]);
				loY.Add(afY[i]);
			}
			return Tuple.Create(loX.ToArray(), loY.ToArray());
		}

		/// <summary>
		/// The point lying the given distance along the path from its first vertex. Distances up to
		/// the tolerance before the start or past the end give the end points; beyond that the point is NaN.
		/// </summary>
		public static PointOnPathInfo CoordinateOnPath(I2DCoordinateSequenceDouble aoPath, double afDistance, double afTolerance)
		{
			var loResult = new PointOnPathInfo();
			int liCount = aoPath.Count;
			if (liCount == 0 || afDistance < -afTolerance) return loResult;
			if (afDistance <= 0.0 || liCount == 1)
			{
				if (liCount == 1 && afDistance > afTolerance) return loResult;
				loResult.Point = new PointD(aoPath.GetX(0), aoPath.GetY(0));
				loResult.SegmentIndex = 0;
				if (liCount > 1) loResult.Angle = System.Math.Atan2(aoPath.GetY(1) - aoPath.GetY(0), aoPath.GetX(1) - aoPath.GetX(0));
				return loResult;
			}
			double lfWalked = 0.0;
			for (int i = 1; i < liCount; i++)
			{
				double lfX0 = aoPath.GetX(i - 1), lfY0 = aoPath.GetY(i - 1), lfX1 = aoPath.GetX(i), lfY1 = aoPath.GetY(i);
				double lfSegment = LineLength(lfX0, lfY0, lfX1, lfY1);
				if (lfWalked + lfSegment >= afDistance && lfSegment > 0.0)
				{
					double lfT = (afDistance - lfWalked) / lfSegment;
					loResult.Point = new PointD(lfX0 + (lfX1 - lfX0) * lfT, lfY0 + (lfY1 - lfY0) * lfT);
					loResult.SegmentIndex = i - 1;
					loResult.Angle = System.Math.Atan2(lfY1 - lfY0, lfX1 - lfX0);
					return loResult;
				}
				lfWalked += lfSegment;
			}
			if (afDistance - lfWalked <= afTolerance)
			{
				loResult.Point = new PointD(aoPath.GetX(liCount - 1), aoPath.GetY(liCount - 1));
				loResult.SegmentIndex = liCount - 2;
				loResult.Angle = System.Math.Atan2(aoPath.GetY(liCount - 1) - aoPath.GetY(liCount - 2), aoPath.GetX(liCount - 1) - aoPath.GetX(liCount - 2));
			}
			return loResult;
		}

		/// <summary>Distance along the path to the point of the path closest to (x, y).</summary>
		public static double DistanceOnPath(double[] afX, double[] afY, double afPointX, double afPointY)
		{
			if (afX.Length == 0) return double.NaN;
			ClosestSegmentStats loStats = ClosestSegmentToPoint(afPointX, afPointY, afX, afY, false);
			if (loStats.StartIndex < 0) return 0.0;
			double lfDistance = 0.0;
			for (int i = 1; i <= loStats.StartIndex; i++) lfDistance += LineLength(afX[i - 1], afY[i - 1], afX[i], afY[i]);
			PointD loPoint = loStats.ClosestPointStats.Intersection;
			return lfDistance + LineLength(afX[loStats.StartIndex], afY[loStats.StartIndex], loPoint.X, loPoint.Y);
		}

		/// <summary>The point of segment (x1,y1)-(x2,y2) closest to (x,y).</summary>
		private static ClosestPointStats ClosestPointOnSegment(double afX, double afY, double afX1, double afY1, double afX2, double afY2)
		{
			double lfDX = afX2 - afX1, lfDY = afY2 - afY1;
			double lfLengthSq = lfDX * lfDX + lfDY * lfDY;
			double lfT = lfLengthSq == 0.0 ? 0.0 : ((afX - afX1) * lfDX + (afY - afY1) * lfDY) / lfLengthSq;
			lfT = System.Math.Max(0.0, System.Math.Min(1.0, lfT));
			var loPoint = new PointD(afX1 + lfDX * lfT, afY1 + lfDY * lfT);
			return new ClosestPointStats { Intersection = loPoint, Distance = LineLength(afX, afY, loPoint.X, loPoint.Y) };
		}

		/// <summary>
		/// The segment of the path closest to (x, y) and the closest point on it. With abClosed the
		/// segment from the last vertex back to the first counts too (its StopIndex is 0).
		/// </summary>
		public static ClosestSegmentStats ClosestSegmentToPoint(double afX, double afY, double[] afPathX, double[] afPathY, bool abClosed)
		{
			var loBest = new ClosestSegmentStats();
			int liCount = System.Math.Min(afPathX.Length, afPathY.Length);
			if (liCount == 1)
			{
				loBest.StartIndex = 0;
				loBest.StopIndex = 0;
				loBest.ClosestPointStats = ClosestPointOnSegment(afX, afY, afPathX[0], afPathY[0], afPathX[0], afPathY[0]);
			}
			int liSegments = abClosed && liCount > 2 ? liCount : liCount - 1;
			for (int i = 0; i < liSegments; i++)
			{
				int liStop = (i + 1) % liCount;
				ClosestPointStats loPoint = ClosestPointOnSegment(afX, afY, afPathX[i], afPathY[i], afPathX[liStop], afPathY[liStop]);
				if (loBest.StartIndex < 0 || loPoint.Distance < loBest.ClosestPointStats.Distance)
				{
					loBest.StartIndex = i;
					loBest.StopIndex = liStop;
					loBest.ClosestPointStats = loPoint;
					loBest.IntersectionDistanceFromStart = LineLength(afPathX[i], afPathY[i], loPoint.Intersection.X, loPoint.Intersection.Y);
				}
			}
			return loBest;
		}

		/// <summary>Start index of the segment of the open path closest to the point; -1 for fewer than two vertices.</summary>
		public static int ClosestSegmentToPoint2(PointD aoPoint, double[] afPathX, double[] afPathY)
		{
			return afPathX.Length < 2 ? -1 : ClosestSegmentToPoint(aoPoint.X, aoPoint.Y, afPathX, afPathY, false).StartIndex;
		}

		/// <summary>
		/// The two points at the given distance from the first point, on either side of the line
		/// towards the second point (left first). Both are invalid when the two points coincide.
		/// </summary>
		public static PointD[] CreatePerpendicularSegments(PointD aoFrom, PointD aoTowards, double afLength)
		{
			double lfDX = aoTowards.X - aoFrom.X, lfDY = aoTowards.Y - aoFrom.Y;
			double lfLength = System.Math.Sqrt(lfDX * lfDX + lfDY * lfDY);
			if (lfLength == 0.0 || double.IsNaN(lfLength)) return new[] { PointD.Invalid, PointD.Invalid };
			double lfNX = -lfDY / lfLength * afLength, lfNY = lfDX / lfLength * afLength;
			return new[] { new PointD(aoFrom.X + lfNX, aoFrom.Y + lfNY), new PointD(aoFrom.X - lfNX, aoFrom.Y - lfNY) };
		}

		/// <summary>
		/// The end points of a line of half-length afDistance through (x, y), square to the compass
		/// heading (degrees, 0 = north, clockwise): left of the travel direction first.
		/// </summary>
		public static void CreateLineEndPoints(double afX, double afY, float afHeading, double afDistance, ref PointD aoLeft, ref PointD aoRight)
		{
			double lfRad = afHeading * System.Math.PI / 180.0;
			double lfRightX = System.Math.Cos(lfRad) * afDistance, lfRightY = -System.Math.Sin(lfRad) * afDistance;
			aoLeft = new PointD(afX - lfRightX, afY - lfRightY);
			aoRight = new PointD(afX + lfRightX, afY + lfRightY);
		}

		/// <summary>The point at the angle (radians, counter-clockwise from +X) and radius around the centre.</summary>
		public static void PointOnCircle(PointD aoCenter, double afAngle, double afRadius, ref PointD aoResult)
		{
			aoResult = new PointD(aoCenter.X + afRadius * System.Math.Cos(afAngle), aoCenter.Y + afRadius * System.Math.Sin(afAngle));
		}
	}

	/// <summary>Cohen–Sutherland line clipping against a rectangle.</summary>
	public static class CohenSutherland
	{
		private const int Inside = 0, LeftCode = 1, RightCode = 2, BottomCode = 4, TopCode = 8;

		private static int Code(RectangleD aoRect, double afX, double afY)
		{
			int liCode = Inside;
			if (afX < aoRect.Left) liCode |= LeftCode; else if (afX > aoRect.Right) liCode |= RightCode;
			if (afY < aoRect.Bottom) liCode |= BottomCode; else if (afY > aoRect.Top) liCode |= TopCode;
			return liCode;
		}

		/// <summary>Length of the part of the line from start to stop that lies inside the rectangle.</summary>
		public static double IntersectionLength(RectangleD aoRect, PointD aoStart, PointD aoStop)
		{
			double lfX0 = aoStart.X, lfY0 = aoStart.Y, lfX1 = aoStop.X, lfY1 = aoStop.Y;
			int liCode0 = Code(aoRect, lfX0, lfY0), liCode1 = Code(aoRect, lfX1, lfY1);
			while (true)
			{
				if ((liCode0 | liCode1) == 0) return GeometryUtils.LineLength(lfX0, lfY0, lfX1, lfY1);
				if ((liCode0 & liCode1) != 0) return 0.0;
				int liOut = liCode0 != 0 ? liCode0 : liCode1;
				double lfX, lfY;
				if ((liOut & TopCode) != 0) { lfX = lfX0 + (lfX1 - lfX0) * (aoRect.Top - lfY0) / (lfY1 - lfY0); lfY = aoRect.Top; }
				else if ((liOut & BottomCode) != 0) { lfX = lfX0 + (lfX1 - lfX0) * (aoRect.Bottom - lfY0) / (lfY1 - lfY0); lfY = aoRect.Bottom; }
				else if ((liOut & RightCode) != 0) { lfY = lfY0 + (lfY1 - lfY0) * (aoRect.Right - lfX0) / (lfX1 - lfX0); lfX = aoRect.Right; }
				else { lfY = lfY0 + (lfY1 - lfY0) * (aoRect.Left - lfX0) / (lfX1 - lfX0); lfX = aoRect.Left; }
				if (liOut == liCode0) { lfX0 = lfX; lfY0 = lfY; liCode0 = Code(aoRect, lfX0, lfY0); }
				else { lfX1 = lfX; lfY1 = lfY; liCode1 = Code(aoRect, lfX1, lfY1); }
			}
		}
	}
}
