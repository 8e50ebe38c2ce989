using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using DraraRen.SDK.Logging;
using SerTypes;
using NLog;


namespace DraraRen.SDK.Formatting
{
	/// <summary>
	/// Pave project file format.
	/// </summary>
	public class ProjectFile
	{

		/// <summary>
		/// File name
		/// </summary>
		private string m_Filename;
		public string Filename
		{
			get { return m_Filename; }
			set { m_Filename = value; }
		}
		/// <summary>
		/// Project settings
		/// </summary>
		private ProjectSettings m_ProjectSettings;
		public ProjectSettings ProjectSettings
		{
			get { return m_ProjectSettings; }
			set { m_ProjectSettings = value; }
		}
		/// <summary>
		/// Chunk of Data: ThermalData
		/// </summary>
		private List<ThermalRow> m_ThermalData;
		public List<ThermalRow> ThermalData
		{
			get { return m_ThermalData; }
			set { m_ThermalData = value; }
		}
		/// <summary>
		/// Chunk of Data: Weather Data.
		/// </summary>
		private List<WeatherData> m_WeatherData;
		public List<WeatherData> WeatherData
		{
			get { return m_WeatherData; }
			set { m_WeatherData = value; }
		}
		/// <summary>
		/// Chunk of Data: Single temperature spots.
		/// </summary>
		private Dictionary<byte, List<SingleIRSpot>> m_SingleTemperatures;
		public Dictionary<byte, List<SingleIRSpot>> SingleTemperatures
		{
			get { return m_SingleTemperatures; }
			set { m_SingleTemperatures = value; }
		}
		/// <summary>
		/// Chunk of Data: List of PaveEvent.
		/// </summary>
		private List<PaveEvent> m_PaveEvents;
		public List<PaveEvent> PaveEvents
		{
			get { return m_PaveEvents; }
			set { m_PaveEvents = value; }
		}
		/// <summary>
		/// Chunk of Data: List of PaveEventV2.
		/// </summary>
		private List<PaveEventV2> m_PaveEventsV2;
		public List<PaveEventV2> PaveEventsV2
		{
			get { return m_PaveEventsV2; }
			set { m_PaveEventsV2 = value; }
		}
		/// <summary>
		/// Chunk of Data: List of Thickness.
		/// </summary>
		private List<Thickness> m_ThicknessData;
		public List<Thickness> Thickness
		{
			get { return m_ThicknessData; }
			set { m_ThicknessData = value; }
		}

		/// <summary>
		/// Read project meta info.
		/// </summary>
		/// <param name="filename">Filename to read from.</param>
		/// <returns>Project settings.</returns>
		public static ProjectSettings ReadProjectMetaInfo(string filename)
		{
			try
			{
				using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					// The header starts at byte 12, right after the 12 signature bytes written by
					// WriteProjectMetaInfo.
					fs.Position = 12; // PaveProj0002
					// A new serializer reads one object from the current position; anything other
					// than ProjectSettings yields null.
					BinaryFormatter serializer = new SerTypesSerializer(fs);
					object obj = serializer.Deserialize();
					if (obj is ProjectSettings)
					{
						return (obj as ProjectSettings);
					}
				}
			}
			catch (Exception ex)
			{
				// Errors are logged and swallowed, so callers see null rather than an exception.
				m_Logger.ErrorException("Reading error. FileName='" + filename + "'", ex);
			}
			return null;
		}


		/// <summary>
		/// Logger.
		/// </summary>
        private static Logger m_Logger = LogManager.GetLogger("ProjectFile");


		/// <summary>
		/// Synchronously read report from file.
		/// </summary>
		/// <param name="filename">Full path to file.</param>
		/// <returns>Pave report or null.</returns>
		public static ProjectFile Read(string filename)
		{
			// The synchronous read passes no state, so no progress is reported and a failure comes
			// back from DoRead as an exception, which gives null.
			ProjectFile file = new ProjectFile();
			file.m_Filename = filename;
			try
			{
				file.DoRead(null);
			}
			catch (Exception)
			{
				return null;
			}
			return file;
		}


		/// <summary>
		/// Asynchronously read report from file.
		/// </summary>
		/// <param name="filename">Full path to file.</param>
		/// <param name="progressCallback">Progress callback.</param>
		/// <returns>Pave report or null.</returns>
		public static ProjectFile Read(string filename, OnProgressDelegate progressCallback)
		{
			// The instance is returned before reading starts; its lists stay null until the worker
			// thread reaches DoRead.
			ProjectFile file = new ProjectFile();

			// The callback is required because it is the only way the caller learns of completion
			// or failure.
			if (progressCallback == null)
			{
				throw new ArgumentNullException();
			}

			if (!File.Exists(filename))
			{
				throw new FileNotFoundException(filename + " doesn't exist");
			}

			file.m_Filename = filename;

			AsyncProgressState apState = new AsyncProgressState();
			apState.Status = new AsyncOperationStatus(file);
			apState.ProgressCallback = progressCallback;

			// Reading runs on a pool thread; the caller must wait for the completed status before
			// touching the data.
			System.Threading.ThreadPool.QueueUserWorkItem(file.DoRead, apState);

			return file;
		}


		/// <summary>
		/// Async state.
		/// </summary>
		private class AsyncProgressState
		{
			public AsyncOperationStatus Status;
			public OnProgressDelegate ProgressCallback;
		}


		/// <summary>
		/// Actual reader code.
		/// </summary>
		/// <param name="state">Async state.</param>
		public void DoRead(object state)
		{
			// The settings are read with a separate stream, so a bad header leaves them null while
			// the records are still read.
			m_ProjectSettings = ReadProjectMetaInfo(m_Filename);
			// All lists are replaced before reading, so a repeated read never mixes old and new
			// records.
			m_ThermalData = new List<ThermalRow>();
			m_WeatherData = new List<WeatherData>();
			m_SingleTemperatures = new Dictionary<byte, List<SingleIRSpot>>();
			m_PaveEvents = new List<PaveEvent>();
			m_PaveEventsV2 = new List<PaveEventV2>();
			m_ThicknessData = new List<Thickness>();

			AsyncProgressState apState = (AsyncProgressState)state;
			if (apState != null)
			{
				// Progress runs from 0 to 100, matching the percentage computed below.
				apState.Status.SetPositionAt100Percent(100);
			}
			long lNewProgress;
			long lOldProgress = 0;

			try
			{
				using (FileStream fs = new FileStream(m_Filename, FileMode.Open, FileAccess.Read, FileShare.Read))
				{
					// Records always start at byte 100000, the fixed size of the padded header
					// block.
					fs.Position = 100000;

					BinaryFormatter serializer = new SerTypesSerializer(fs);
					object obj = null;
					while (fs.Position < fs.Length)
					{
						// Percentage of the file consumed, e.g. position 550000 of 1000000 gives
						// 55; the callback fires only when it changes.
						lNewProgress = 100 * fs.Position / fs.Length;
						if ((apState != null) && (lOldProgress != lNewProgress))
						{
							apState.Status.SetProgress(lNewProgress);
							apState.ProgressCallback(apState.Status);
							lOldProgress = lNewProgress;
						}

						// Records of any type not listed below are read and dropped.
						obj = serializer.Deserialize();

						// Check type.
						if (obj is ThermalRow)
						{
							m_ThermalData.Add(obj as ThermalRow);
						}
						else if (obj is WeatherData)
						{
							m_WeatherData.Add(obj as WeatherData);
						}
						else if (obj is SingleIRSpot)
						{
							SingleIRSpot ssRow = (obj as SingleIRSpot);
							// Spots are grouped by sensor ID, one list per sensor, in file order.
							if (!m_SingleTemperatures.ContainsKey(ssRow.SensorID))
							{
								m_SingleTemperatures.Add(ssRow.SensorID, new List<SingleIRSpot>());
							}
							m_SingleTemperatures[ssRow.SensorID].Add(ssRow);
						}
						else if (obj is PaveEvent)
						{
							m_PaveEvents.Add(obj as PaveEvent);
						}
						else if (obj is PaveEventV2)
						{
							m_PaveEventsV2.Add(obj as PaveEventV2);
						}
						else if (obj is Thickness)
						{
							m_ThicknessData.Add(obj as Thickness);
						}
					}
					// Completion is reported only after every record has been read; an exception
					// skips this and sets the operation exception instead.
					if (apState != null)
					{
						apState.Status.SetIsCompleted();
						apState.Status.SetProgress(100);
						apState.ProgressCallback(apState.Status);
					}
				}
			}
			catch (Exception ex)
			{
				m_Logger.ErrorException("Reading error. FileName='" + m_Filename + "'", ex);
				if (apState != null)
				{
					apState.Status.SetOperationException(ex);
					apState.ProgressCallback(apState.Status);
				}
				else
				{
					// The synchronous read has no status to report through, so it gets the exception.
					throw;
				}
			}
		}


		/// <summary>
		/// Write project meta info.
		/// </summary>
		/// <param name="filename">Filename to write to.</param>
		/// <param name="projectSettings">Settings to write.</param>
		public static void WriteProjectMetaInfo(string filename, ProjectSettings projectSettings)
		{
			// FileMode.Create truncates an existing file, so this must run before any records are
			// appended.
			using (FileStream fs = new FileStream(filename, FileMode.Create, FileAccess.Write))
			{
				BinaryFormatter serializer = new SerTypesSerializer(fs);
				// The 12-byte signature ProjectFileStream.Open and LogfileV6 expect; readers skip to byte 12.
				fs.Write(Encoding.ASCII.GetBytes("PaveProj0002"), 0, 12);
				serializer.Serialize(projectSettings);
				// The header is padded with zeros to exactly 100000 bytes; settings larger than
				// that make the length negative and the write fails.
				byte[] buff = new byte[100000 - fs.Position];
				fs.Write(buff, 0, buff.Length);
			}
		}


		/// <summary>
		/// Synchronously write specified #projectFile to a file #filename.
		/// </summary>
		/// <param name="filename">Filename to write to.</param>
		/// <param name="projectFile">Project file to write.</param>
		public static void Write(string filename, ProjectFile projectFile)
		{
			// With no settings nothing is written and no callback fires, even in the asynchronous
			// overload.
			if (projectFile.m_ProjectSettings == null)
			{
				return;
			}
			projectFile.m_Filename = filename;
			projectFile.DoWrite(null);
		}


		/// <summary>
		/// Asynchronously write specified #projectFile to a file #filename.
		/// </summary>
		/// <param name="filename">Filename to write to.</param>
		/// <param name="projectFile">Project file to write.</param>
		/// <param name="progressCallback">Progress callback.</param>
		public static void Write(string filename, ProjectFile projectFile, OnProgressDelegate progressCallback)
		{
			if (projectFile.m_ProjectSettings == null)
			{
				return;
			}

			// The callback is checked after the settings, so a missing settings object returns
			// silently even with a null callback.
			if (progressCallback == null)
			{
				throw new ArgumentNullException();
			}

			projectFile.m_Filename = filename;

			AsyncProgressState apState = new AsyncProgressState();
			apState.Status = new AsyncOperationStatus(projectFile);
			apState.ProgressCallback = progressCallback;

			// The write runs on a pool thread; the caller must not change the lists until
			// completion is reported.
			System.Threading.ThreadPool.QueueUserWorkItem(projectFile.DoWrite, apState);
		}


		/// <summary>
		/// Actual writer code.
		/// </summary>
		/// <param name="state">Async state.</param>
		public void DoWrite(object state)
		{
			AsyncProgressState apState = (AsyncProgressState)state;

			// The total counts every record of every kind and is the divisor for progress.
			long lTotal = 0;
			lTotal += (m_ThermalData != null ? m_ThermalData.Count : 0);
			lTotal += (m_WeatherData != null ? m_WeatherData.Count : 0);
			lTotal += (m_PaveEvents != null ? m_PaveEvents.Count : 0);
			lTotal += (m_PaveEventsV2 != null ? m_PaveEventsV2.Count : 0);
			lTotal += (m_ThicknessData != null ? m_ThicknessData.Count : 0);
			if (m_SingleTemperatures != null)
			{
				foreach (KeyValuePair<byte, List<SingleIRSpot>> pairs in m_SingleTemperatures)
				{
					lTotal += pairs.Value.Count;
				}
			}

			if (apState != null)
			{
				apState.Status.SetPositionAt100Percent(100);
			}
			long lNewProgress;
			long lOldProgress = 0;

			long lRowCounter = 0;

			// Writing the header recreates the file. In the synchronous write its errors reach the
			// caller; on the pool thread they are reported through the callback like record errors.
			if (apState == null)
			{
				WriteProjectMetaInfo(m_Filename, m_ProjectSettings);
			}
			try
			{
				if (apState != null)
				{
					WriteProjectMetaInfo(m_Filename, m_ProjectSettings);
				}
				// Records are appended after the 100000-byte header in a fixed order: thermal,
				// weather, single spots, events, V2 events, thickness.
				using (FileStream fs = new FileStream(m_Filename, FileMode.Append, FileAccess.Write))
				{
					BinaryFormatter serializer = new SerTypesSerializer(fs);

					// Thermal.
					if (m_ThermalData != null)
					{
						foreach (ThermalRow thermalRow in m_ThermalData)
						{
							// The counter is read before increment, so progress goes from 0 up to
							// just under 100, e.g. row 49 of 50 gives 98.
							lNewProgress = (lRowCounter++) * 100 / lTotal;
							if ((apState != null) && (lOldProgress != lNewProgress))
							{
								apState.Status.SetProgress(lNewProgress);
								apState.ProgressCallback(apState.Status);
								lOldProgress = lNewProgress;
							}

							serializer.Serialize(thermalRow);
						}
					}
					// WeatherData.
					if (m_WeatherData != null)
					{
						foreach (WeatherData weatherData in m_WeatherData)
						{
							lNewProgress = (lRowCounter++) * 100 / lTotal;
							if ((apState != null) && (lOldProgress != lNewProgress))
							{
								apState.Status.SetProgress(lNewProgress);
								apState.ProgressCallback(apState.Status);
								lOldProgress = lNewProgress;
							}

							serializer.Serialize(weatherData);
						}
					}
					// Single Temperatures.
					if (m_SingleTemperatures != null)
					{
						// Spots are written sensor by sensor; reading groups them again by sensor
						// ID.
						foreach (KeyValuePair<byte, List<SingleIRSpot>> pairs in m_SingleTemperatures)
						{
							foreach (SingleIRSpot singleTemp in pairs.Value)
							{
								lNewProgress = (lRowCounter++) * 100 / lTotal;
								if ((apState != null) && (lOldProgress != lNewProgress))
								{
									apState.Status.SetProgress(lNewProgress);
									apState.ProgressCallback(apState.Status);
									lOldProgress = lNewProgress;
								}

								serializer.Serialize(singleTemp);
							}
						}
					}
					// Pave events.
					if (m_PaveEvents != null)
					{
						foreach (PaveEvent paveEvent in m_PaveEvents)
						{
							lNewProgress = (lRowCounter++) * 100 / lTotal;
							if ((apState != null) && (lOldProgress != lNewProgress))
							{
								apState.Status.SetProgress(lNewProgress);
								apState.ProgressCallback(apState.Status);
								lOldProgress = lNewProgress;
							}

							serializer.Serialize(paveEvent);
						}
					}
					// Pave events V2.
					if (m_PaveEventsV2 != null)
					{
						foreach (PaveEventV2 paveEventV2 in m_PaveEventsV2)
						{
							lNewProgress = (lRowCounter++) * 100 / lTotal;
							if ((apState != null) && (lOldProgress != lNewProgress))
							{
								apState.Status.SetProgress(lNewProgress);
								apState.ProgressCallback(apState.Status);
								lOldProgress = lNewProgress;
							}

							serializer.Serialize(paveEventV2);
						}
					}
					// Thickness.
					if (m_ThicknessData != null)
					{
						foreach (Thickness thickness in m_ThicknessData)
						{
							lNewProgress = (lRowCounter++) * 100 / lTotal;
							if ((apState != null) && (lOldProgress != lNewProgress))
							{
								apState.Status.SetProgress(lNewProgress);
								apState.ProgressCallback(apState.Status);
								lOldProgress = lNewProgress;
							}

							serializer.Serialize(thickness);
						}
					}
				}
				// Completion is reported only after the stream is closed, so the file is complete
				// when the callback sees it.
				if (apState != null)
				{
					apState.Status.SetIsCompleted();
					apState.Status.SetProgress(100);
					apState.ProgressCallback(apState.Status);
				}
			}
			catch (Exception ex)
			{
				m_Logger.ErrorException("Writing error. FileName='" + m_Filename + "'", ex);
				if (apState != null)
				{
					apState.Status.SetOperationException(ex);
					apState.ProgressCallback(apState.Status);
				}
			}
		}
	}
}
