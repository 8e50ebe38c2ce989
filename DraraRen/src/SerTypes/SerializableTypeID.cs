/*
 * Names each serializable record kind; IByteArrayConvertible implementers report theirs through
 * TypeID.
 */
namespace SerTypes
{
	public enum SerializableTypeID
	{
		ProjectSettings,
		ThermalRow,
		GPSPosition,
		PaveEvent,
		PaveEventV2,
		WeatherData,
		AsphaltDeliveryBill,
		ProjectSettingsV7,
		GPSPositionWithQuality,
		ThermalSensorInfo,
		GPSPositionPrecise,
		SingleIRSpot,
		SingleIRSensorInfo,
		ProjectSettingsV8,
		Thickness,
	}
}
