using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace LORDATIX
{
	/// <summary>Array helpers: raw copies of primitive arrays to and from streams, and small array builders.</summary>
	public static class Arrays
	{
		private const int ChunkBytes = 81920;

		/// <summary>Writes the raw bytes of the segment's elements at the stream's position.</summary>
		public static void CopyToStream<T>(ArraySegment<T> aoValues, Stream aoStream)
		{
			int liSize = Marshal.SizeOf(typeof(T));
			WriteBytes(aoValues.Array, aoValues.Offset * liSize, aoValues.Count * liSize, aoStream);
		}

		/// <summary>Writes the raw bytes of all elements (elementSize bytes each) at the stream's position.</summary>
		public static void CopyToStream<T>(T[] aoValues, Stream aoStream, int aiElementSize)
		{
			WriteBytes(aoValues, 0, aoValues.Length * aiElementSize, aoStream);
		}

		private static void WriteBytes(Array aoValues, int aiByteOffset, int aiByteCount, Stream aoStream)
		{
			byte[] laBuffer = new byte[System.Math.Min(System.Math.Max(aiByteCount, 1), ChunkBytes)];
			while (aiByteCount > 0)
			{
				int liCount = System.Math.Min(aiByteCount, laBuffer.Length);
				Buffer.BlockCopy(aoValues, aiByteOffset, laBuffer, 0, liCount);
				aoStream.Write(laBuffer, 0, liCount);
				aiByteOffset += liCount;
				aiByteCount -= liCount;
			}
		}

		/// <summary>Reads byteLength bytes from the stream into the target, starting at element targetIndex.</summary>
		public static void CopyFrom<T>(Stream aoStream, int aiByteLength, T[] aoTarget, int aiTargetIndex)
			=> CopyFrom(aoStream, aiByteLength, (Array)aoTarget, aiTargetIndex);

		/// <summary>Reads byteLength bytes from the stream into an array of primitives, starting at element targetIndex.</summary>
		public static void CopyFrom(Stream aoStream, int aiByteLength, Array aoTarget, int aiTargetIndex)
		{
			int liOffset = aiTargetIndex * Marshal.SizeOf(aoTarget.GetType().GetElementType());
			byte[] laBuffer = new byte[System.Math.Min(System.Math.Max(aiByteLength, 1), ChunkBytes)];
			while (aiByteLength > 0)
			{
				int liRead = aoStream.Read(laBuffer, 0, System.Math.Min(aiByteLength, laBuffer.Length));
				if (liRead <= 0) throw new EndOfStreamException();
				Buffer.BlockCopy(laBuffer, 0, aoTarget, liOffset, liRead);
				liOffset += liRead;
				aiByteLength -= liRead;
			}
		}

		/// <summary>Writes each source value times the scalar to the same index of the target (may be the source).</summary>
		public static void MultiplyByScalar(double afScalar, double[] aoSource, double[] aoTarget)
		{
			for (int i = 0; i < aoSource.Length; i++) aoTarget[i] = aoSource[i] * afScalar;
		}

		/// <summary>An array of the given length holding the value in every element.</summary>
		public static T[] Repeat<T>(int aiCount, T aoValue)
		{
			var laResult = new T[aiCount];
			for (int i = 0; i < aiCount; i++) laResult[i] = aoValue;
			return laResult;
		}

		/// <summary>start, start+1, ... (count values).</summary>
		public static int[] CreateSequentialArrayInt32(int aiStart, int aiCount)
		{
			var laResult = new int[aiCount];
			for (int i = 0; i < aiCount; i++) laResult[i] = aiStart + i;
			return laResult;
		}

		/// <summary>Index of the element closest to the value (first one on ties); -1 for an empty array. NaN elements are skipped.</summary>
		public static int FindNearestIndex(float[] aoValues, float afValue)
		{
			int liBest = -1;
			double lfBest = double.MaxValue;
			for (int i = 0; i < aoValues.Length; i++)
			{
				double lfDiff = System.Math.Abs((double)aoValues[i] - afValue);
				if (lfDiff < lfBest) { lfBest = lfDiff; liBest = i; }
			}
			return liBest;
		}

		/// <summary>Sample standard deviation (n-1) of the non-NaN values; False when fewer than two values.</summary>
		public static bool SampleStandardDeviation(float[] aoValues, out float afResult)
		{
			afResult = float.NaN;
			if (aoValues == null) return false;
			int liCount = 0;
			double lfSum = 0, lfSumSq = 0;
			foreach (float lfValue in aoValues)
			{
				if (float.IsNaN(lfValue)) continue;
				liCount++;
				lfSum += lfValue;
			}
			if (liCount < 2) return false;
			double lfMean = lfSum / liCount;
			foreach (float lfValue in aoValues)
			{
				if (!float.IsNaN(lfValue)) lfSumSq += (lfValue - lfMean) * (lfValue - lfMean);
			}
			afResult = (float)System.Math.Sqrt(lfSumSq / (liCount - 1));
			return true;
		}

		/// <summary>True when both arrays have the same length and elements.</summary>
		public static bool Compare<T>(T[] aoFirst, T[] aoSecond)
		{
			if (aoFirst == null || aoSecond == null) return aoFirst == aoSecond;
			if (aoFirst.Length != aoSecond.Length) return false;
			var loComparer = EqualityComparer<T>.Default;
			for (int i = 0; i < aoFirst.Length; i++)
			{
				if (!loComparer.Equals(aoFirst[i], aoSecond[i])) return false;
			}
			return true;
		}
	}
}
