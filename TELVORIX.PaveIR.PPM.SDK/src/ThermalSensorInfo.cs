/*
 * Mutable holder for a sensor's status, its address and its position within a thermal row.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
    public class ThermalSensorInfo
    {
        private SensorStatus m_SensorStatus;
        private uint m_Address;
        /// <summary>
        /// The setters store values without validation, so this index is not checked against the
        /// spot count of any row.
        /// </summary>
        private int m_IndexInThermalRow;

        public int IndexInThermalRow
        {
            get { return m_IndexInThermalRow; }
            set { m_IndexInThermalRow = value; }
        }

        public uint Address
        {
            get { return m_Address; }
            set { m_Address = value; }
        }

        public SensorStatus SensorStatus
        {
            get { return m_SensorStatus; }
            set { m_SensorStatus = value; }
        }
    }
}
