using SerTypes;
using System;


namespace DraraRen.SDK
{
	/// <summary>
	/// The callback that is used to receive objects a previously called BeginRead() call.
	/// The call is made for each deserialized object. It is guranteed that it will be called
	/// from the main thread.
	/// When the deserialized output parameter is null the execution has completed and no further
	/// objects are to be expected.
	/// </summary>
	/// <param name="deserializedItem"></param>
	public delegate void OnObjectReadDelegate(object deserializedItem, IAsyncOperationStatus operationStatus);

	/// <summary>
	/// Interface for accessing project data in read or write mode.
	/// Note that it is possible to append more rows even after
	/// calling BeginRead(), and then calling BeginRead() again will
	/// effectivley rewind the stream followed by an async read.
	/// If you do not want to read the appended data after the operation was started,
	/// either set ReadableOnlyUntilCurrentEOF to true before calling BeginRead(),
	/// or modify your OnObjectReadDelegate to not handle any more callbacks when the
	/// file EOF was reached (check with a double of the passed-in operationStatus, or
	/// call BeginRead() to start a *new* async operation in such a case.
	/// </summary>
	public interface IProjectStream
	{
		string ProjectStreamName { get; set; }

		bool CanWrite { get; }
		bool CanRead { get; }

		/// <summary>
		/// Close the project file.
		/// This method guarantees that it cannot throw an exception.
		/// </summary>
		void Close();
		bool IsOpen { get; }

		/// <summary>
		/// Project settings and data objects are read and written through an open stream.
		/// </summary>
		void Open();

		SerTypes.ProjectSettings ReadProjectSettings();
		void WriteProjectSettings(SerTypes.ProjectSettings newSettings);

		/// <summary>
		/// Append another object to the file.
		/// </summary>
		/// <param name="dataObject">The object to append.</param>
		void Append(Object dataObject);
		/// <summary>
		/// Append several objects to the file.
		/// </summary>
		/// <param name="sourceArray">The array containing the objects to be appended.</param>
		/// <param name="startIndex">Index of the first element to be appended.</param>
		/// <param name="count">The number of elements of sourceArray to be appended.</param>
		void Append(Object[] sourceArray, int startIndex, int count);

		/// <summary>
		/// Reads one object from the stream.
		/// </summary>
		/// <returns>Object, or null on EOF.</returns>
		Object Read();

		/// <summary>
		/// This method starts an async operation to deserialize the whole file,
		/// and will call OnObjectReadCallback each time a new object was deserialized,
		/// and will set StreamReadOperation.EOFReached
		/// when it has reada all.
		/// </summary>
		/// <param name="objectReadCallback">This callback is called for each deserialized object</param>
		/// <returns>
		/// object to monitor progress. its EOFReached property is set true in the OnObjectReadCallback call when the file has been read
		/// till the end
		/// </returns>
		IAsyncOperationStatus BeginRead(OnObjectReadDelegate objectReadCallback);
	}


	/// <summary>
	/// Sources of travel distance or position data.
	/// </summary>
	public enum MotionDataProviders
	{
		None,
		Odo,
		GPS,
		Odo_Dummy,
		// To support custom ODO Trigger object
		DF135,
		// A movement trigger on MTS C202, that will enable/disable 
		// MTPS events based on movement events.
		MTSC202MovementTrigger,
	}

	public enum ThermalDataProviders
	{
		None,
		Bars,
		MTPS,
		DigitalSensors,
		Simulator,
	}

	public enum WeatherDataProviders
	{
		None,
		WeatherStationWX110,
		Dummy
	}

	public enum SingleIRSensors
	{
		None, // Single IR Sensors not supported in configuration
		Any,  // Single IR sensors are supported and should be captured
		Specific // A specific type of single IR sensor is expected to deliver data for capture
	}

	/// <summary>
	/// Aliases share the values of TELVORIX.PaveIR.PPM.SDK.SensorStatus: V7 files name the states
	/// Available/NA/Ignored, V8 files Active/Inactive/Faulty.
	/// </summary>
	public enum SensorStatus : byte
	{
		OK,
		Missing,
		GeneralError,
		Available = OK, Active = OK,
		NA = Missing, Inactive = Missing,
		Ignored = GeneralError, Faulty = GeneralError
	}

	public enum PaveEvents
	{
		Unspecific,
		ProjectStarted,
		ProjectStopped,
	}
}
