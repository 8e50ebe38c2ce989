/*
 * Keeps an in-memory index of thermal rows from a log file and rereads each row's spot values from
 * disk when asked. The index holds only the distance, spot count and file offset of each row's
 * spots. FindRowIndex binary-searches the index, so rows must be added with distances in ascending
 * order. GetSegment uses that search, then reads rows one by one until the end distance. File
 * reads in every instance share one static lock.
 */
using System.Collections.Generic;

namespace DraraRen.SDK.Logging
{
    public class DataCache
    {
        private string m_FileName;
        private List<ThermalRowEntry> m_ThermalData;
        /// <summary>
        /// Sized for 255 shorts, the most a byte-sized SpotLength can count, so one buffer fits any
        /// row's spots.
        /// </summary>
        private byte[] m_ByteArray = new byte[byte.MaxValue * sizeof(System.Int16)];
        internal DataCache(string filename)
        {
            m_FileName = filename;
            m_ThermalData = new List<ThermalRowEntry>();
        }

        internal void AddThermalRow(SerTypes.ThermalRow thermalRow, long filePosition)
        {
            // Moves the offset past the row's fixed fields, whose size depends on which GPS
            // position type the row carries, if any, so the offset points at the spot data.
            if (thermalRow.GPSPosition == null)
            {
                filePosition += 21;
            }
            else if (thermalRow.GPSPosition is SerTypes.GPSPositionPrecise)
            {
                filePosition += 42;
            }
            else if (thermalRow.GPSPosition is SerTypes.GPSPositionWithQuality)
            {
                filePosition += 34;
            }
            else
            {
                filePosition += 32;
            }

            ThermalRowEntry entry = new ThermalRowEntry();
            entry.Distance = thermalRow.Distance;
            entry.FilePosition = filePosition;
            entry.SpotLength = (byte)thermalRow.Spots.Length;
            m_ThermalData.Add(entry);
        }

        public int GetDistance(int index)
        {
            return m_ThermalData[index].Distance;
        }

        public SerTypes.ThermalRow GetThermalRow(int index)
        {
            int distance = m_ThermalData[index].Distance;
            long filePos = m_ThermalData[index].FilePosition;
            byte numBytes = m_ThermalData[index].SpotLength;

            lock(lockObject)
            {
                using (System.IO.FileStream fileStream = System.IO.File.Open(m_FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {
                    // An offset at or past the end of the file makes the method return null
                    // instead of a row.
                    if (filePos < fileStream.Length)
                    {
                        fileStream.Position = filePos;
                        short[] spots = new short[numBytes];

                        fileStream.Read(m_ByteArray, 0, numBytes * sizeof(System.Int16));
                        // Reinterprets the raw bytes as shorts. For example, 3 spots copy 6 bytes.
                        System.Buffer.BlockCopy(m_ByteArray, 0, spots, 0, numBytes * sizeof(System.Int16));

                        SerTypes.ThermalRow row = new SerTypes.ThermalRow();
                        row.Distance = distance;
                        row.Spots = spots;
                        return row;
                    }
                }
            }
            return null;
        }

        public int Count
        {
            get { return m_ThermalData.Count; }
        }

        static object lockObject = new object();

        internal int FindRowIndex(int distanceCM)
        {
            // A target at or beyond the last distance returns the last index without searching.
            if (distanceCM >= GetDistance(Count - 1)) return Count - 1;

            var low = 0;
            var high = Count - 1;
            var range = high - low;
            int mid = low + (range / 2);
            // Returns the last index whose distance is at most the target, or 0 if the target is
            // below the first. For distances 0, 10, 20, 30 and a target of 15, mid goes 1, then 2,
            // then back to 1 and returns 1.
            while (true)
            {
                var dist = GetDistance(mid);
                if (dist > distanceCM)
                {
                    high = mid;
                }
                else
                {
                    low = mid;
                }
                range = high - low;
                mid = low + (range / 2);
                if (low == mid)
                    return mid;
            }
        }

        public SerTypes.ThermalRow[] GetSegment(int startDistanceCM, int endDistanceCM)
        {
            var list = new List<SerTypes.ThermalRow>();
            if (Count == 0) return list.ToArray();


            var nextIndex = FindRowIndex(startDistanceCM);
            if (nextIndex < 0)
            {
                return list.ToArray();
            }

            // The end distance is exclusive, while the first row may lie before the start
            // distance.
            while (nextIndex < Count && GetDistance(nextIndex) < endDistanceCM)
            {
                list.Add(GetThermalRow(nextIndex++));
            }

            return list.ToArray();
        }

        public void Clear()
        {
            // Only the index is emptied; the file and the read buffer stay as they are.
            m_ThermalData.Clear();
        }
    }

    public struct ThermalRowEntry
    {
        public int Distance;
        public long FilePosition;
        public byte SpotLength;
    }
}
