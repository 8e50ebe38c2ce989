using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using NLog;
using DraraRen.SDK.Formatting;
using SerTypes;
using Timer = System.Threading.Timer;

namespace DraraRen.SDK.Logging
{
  /// <summary>
  /// Represents a project disk file stream.
  /// </summary>
  public class ProjectFileStream : IProjectStream
  {
    /// <summary>
    /// Maximum size of persited ProjectSettings to allocate in the project file.
    /// </summary>
    private const int c_ProjectSettingsMaxSize = 100000;

    /// <summary>
    /// Fixed prefix of the protocol in the header in the case of a V2 project file.
    /// </summary>
    private const string c_StartSequence = "PaveProj";

    /// <summary>
    /// Current protocol version to be written for new project files.
    /// </summary>
    private const string c_CurrentProtocolVersion = "0002";

    /// <summary>
    /// Length of the header of a v2 project file in bytes.
    /// </summary>
    private const int c_HeaderLength = 12;

    private static readonly Logger m_Logger = LogManager.GetLogger("ProjFS");

    /// <summary>
    /// Filename of the project file
    /// </summary>
    private string m_FileName;

    /// <summary>
    /// Indicates whether the stream is open or not.
    /// </summary>
    private bool m_IsOpen;

    /// <summary>
    /// Name of the project file.
    /// </summary>
    private string m_Name;


    /// <summary>
    /// Interval in ms for writing of data to the disk.
    /// </summary>
    private int m_WriteInterval = 3000;

    /// <summary>
    /// Indicates whether file was created by PaveDataLogger.
    /// </summary>
    private bool m_WasCreatedByPaveDataLogger;

    /// <summary>
    /// Indicates whether data objects were written beyond the project settings area.
    /// </summary>
    /// <remarks>
    /// Optimization used to limit file access.
    /// </remarks>
    private bool m_ContainsData;

    /// <summary>
    /// Current version of the underlying project file replication protocol.
    /// </summary>
    /// <remarks>
    /// Change Log: 
    /// 1: Version released with PaveDataLogger v1.xx.xx.
    /// 2: First external version. 
    ///    Fixes ID for ProjectSettings
    ///    Introduces CRC for updated data.
    /// </remarks>
    private int m_ProtocolVersion = 1;

    /// <summary>
    /// Queue of objects ready to be written to disk.
    /// </summary>
    private Queue<object> m_ObjectsReadyToWrite;

    /// <summary>
    /// Timer instance used during appending data objects.
    /// </summary>
    private Timer m_WriteTimer;

    /// <summary>
    /// File position and running checksum of the next object for Read().
    /// </summary>
    private long m_ReadPosition = c_ProjectSettingsMaxSize;
    private byte[] m_ReadChecksum;

    #region Construction Ruoutine

    public ProjectFileStream(string name, string fileName)
    {
      m_Name = name;
      m_FileName = fileName;
      m_IsOpen = false;

      m_WriteInterval = 1000;
      m_ObjectsReadyToWrite = new Queue<object>(8);

      m_Logger.Trace("Construction finished! Name={0}; File={1};", name, fileName);
    }

    #endregion

    #region Asynchronous Read

    /// <summary>
    /// Travels through the thread pool as the untyped state argument of DoRead.
    /// </summary>
    private class AsyncReadState
    {
      /// <summary>
      /// Refers to the calling asynchronous operation status.
      /// </summary>
      public AsyncOperationStatus Status;

      /// <summary>
      /// Callback invoked for each object read.
      /// </summary>
      public OnObjectReadDelegate ObjectReadCallback;
    }

    #endregion

    #region Properties

    /// <summary>
    /// Gets a value indicating whether the ProjectFileStream contains data.
    /// </summary>
    /// <value><c>true</c> if the ProjectFileStream contains data; otherwise, <c>false</c>.</value>
    public bool ContainsData
    {
      // Until data has been written in this session, falls back to the file size: anything past
      // the settings area counts as data. A file that cannot be inspected reports no data.
      get
      {
        if (!m_ContainsData)
        {
          try
          {
            var fi = new FileInfo(m_FileName);

            return fi.Length > c_ProjectSettingsMaxSize;
          }
          catch (Exception)
          {
            return false;
          }
        }
        return m_ContainsData;
      }
    }

    public string FileName
    {
      get { return m_FileName; }
      set { m_FileName = value; }
    }

    public bool WasCreatedByPaveDataLogger
    {
      get { return m_WasCreatedByPaveDataLogger; }
    }

    public int WriteInterval
    {
      get { return m_WriteInterval; }
    }

    #endregion

    #region Helper Methods

    /// <summary>
    /// Reads Objects from disk asynchronously
    /// </summary>
    /// <param name="state">
    /// Execution state handling the asynchronous read operation..
    /// </param>
    private void DoRead(object state)
    {
      var readState = (AsyncReadState) state;
      try
      {
        // Locks the whole stream, so writes and settings access wait until the read finishes.
        lock (this)
        {
          m_Logger.Trace("Reading started. FileName='{0}'", m_FileName);

          // Detect whether we have data or not.
          if (!m_ContainsData)
          {
            readState.Status.SetIsCompleted();

            // End with a null object indicateing EOF.
            readState.ObjectReadCallback(null, readState.Status);
            return;
          }


          const int readBufferSize = 5000000;
          const int lookAheadSize = 1000;

          int dataLeftInBufferSize = 0;
          int bytesReadFromFile = 0;
          long position = 0;
          long posBefore = 0;
          var buffer = new byte[readBufferSize];
          using (var ms = new MemoryStream(buffer))
          {
            BinaryFormatter binReader = CreateFormatterForData(ms);
            using (var fs = new FileStream(m_FileName, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
              // Skip settings from the read position.
              fs.Position = 100000;
              // Progress is measured over the bytes after the settings area only.
              readState.Status.SetPositionAt100Percent(fs.Length - 100000);

              // Initial file read.
              bytesReadFromFile = fs.Read(buffer, 0, readBufferSize);

              // Clearing m_IsOpen through Close stops the loop early, and completion is then not
              // reported.
              while (ms.Position < bytesReadFromFile && m_IsOpen)
              {
                posBefore = ms.Position;
                object obj = binReader.Deserialize();

                position += (ms.Position - posBefore);

                readState.Status.SetProgress(position);

                readState.ObjectReadCallback(obj, readState.Status);

                // How much bytes do we have left in our buffer?
                dataLeftInBufferSize = ((int) ms.Length - (int) ms.Position);

                // Are we at the end of our buffer?
                if (bytesReadFromFile == readBufferSize &&
                    dataLeftInBufferSize < lookAheadSize)
                {
                  // Rewind forward file position by the amount that is 
                  // left over in our buffer.
                  fs.Position = fs.Position - dataLeftInBufferSize;

                  // Re-read the data from the new position.
                  bytesReadFromFile = fs.Read(buffer, 0, readBufferSize);


                  // Memory stream must be repositioned in order to provide 
                  // access to the left over data and let the deserialization
                  // work without errors;
                  ms.Position = 0;
                }
              }

              if (m_IsOpen)
              {
                m_Logger.Trace("Reading completed. FileName='{0}'", m_FileName);
                readState.Status.SetIsCompleted();
              }
            }
          }
        }
      }
      catch (Exception ex)
      {
        m_Logger.ErrorException("Reading error. FileName='" + m_FileName + "'", ex);

        readState.Status.SetOperationException(ex);
      }
      // A null object always ends the read, after success, cancellation or failure alike.
      readState.ObjectReadCallback(null, readState.Status);
    }

    /// <summary>
    /// Handles the write timer tick and initializes writing of the accumulated data objects.
    /// </summary>
    /// <param name="state">The state.</param>
    private void Handle_WriteTimer_Tick(object state)
    {
      try
      {
        // Stops the timer while writing so ticks do not overlap.
        if (m_WriteTimer != null)
          m_WriteTimer.Change(-1, -1);

        lock (m_ObjectsReadyToWrite)
        {
          // Check if task is really needed.
          if (m_ObjectsReadyToWrite.Count == 0)
          {
            // An empty queue ends the timer; the next Append creates a new one.
            if (m_WriteTimer != null)
              m_WriteTimer.Dispose();

            m_WriteTimer = null;

            return;
          }
        }

        lock (this)
        {
          using (var fs = new FileStream(m_FileName, FileMode.OpenOrCreate, FileAccess.ReadWrite))
          {
            fs.Position = fs.Length;

            BinaryFormatter bfWriter = null;

            // If file contains data we need to extract the last used checksum.
            if (m_ContainsData)
            {
              // The last four bytes of the file hold the running checksum, which the new writer
              // continues from.
              fs.Position = fs.Position - 4;
              var checksum = new byte[4];

              fs.Read(checksum, 0, 4);

              bfWriter = CreateFormatterForData(fs, checksum);
            }
            else
            {
              bfWriter = CreateFormatterForData(fs);
            }

            lock (m_ObjectsReadyToWrite)
            {
              while (m_ObjectsReadyToWrite.Count > 0)
              {
                // Pop the data object that wants to be written to disk.
                object obj = m_ObjectsReadyToWrite.Dequeue();

                bfWriter.Serialize(obj);

                // Once the file grows past the settings area it is marked as holding data, which
                // enables the checksum read on the next tick.
                if (fs.Position > c_ProjectSettingsMaxSize) m_ContainsData = true;
              }
            }
          }
        }

        if (m_IsOpen && m_WriteTimer != null)
          m_WriteTimer.Change(m_WriteInterval, m_WriteInterval);
      }
      catch (Exception ex)
      {
        m_Logger.ErrorException("Handle_WriteTimer_Tick failed. FileName='" + m_FileName + "'", ex);

        lock (m_ObjectsReadyToWrite)
        {
          if (m_IsOpen && m_WriteTimer != null)
            m_WriteTimer.Change(m_WriteInterval, m_WriteInterval);
        }
      }
    }

    #endregion

    #region IProjectStream Members

    public string ProjectStreamName
    {
      get { return m_Name; }
      set { m_Name = value; }
    }

    /// <summary>
    /// Indicates whether project stream is able to write.
    /// </summary>
    public bool CanWrite
    {
      get { return true; } /* We don't deny write access*/
    }

    /// <summary>
    /// Indicates whether project stream is able to read.
    /// </summary>
    public bool CanRead
    {
      get { return true; } /* We don't deny read access*/
    }

    /// <summary>
    /// Flushes queued objects: starts an immediate one-shot tick if no timer is running, otherwise
    /// writes synchronously. The timer is not restarted because m_IsOpen is already false.
    /// </summary>
    public void Close()
    {
      m_IsOpen = false;

      if (m_WriteTimer == null)
        m_WriteTimer = new Timer(Handle_WriteTimer_Tick, null, 0, -1);
      else
        Handle_WriteTimer_Tick(null);

      m_Logger.Trace("Closed! FileName='{0}'", m_FileName);
    }

    /// <summary>
    /// Indicates whether stream is open or not.
    /// </summary>
    public bool IsOpen
    {
      get { return m_IsOpen; }
    }

    /// <summary>
    /// Opens the associated project file.
    /// </summary>
    public void Open()
    {
      if (m_IsOpen)
        return;

      m_Logger.Trace("Opening... FileName='{0}'", m_FileName);

      // A new file gets only the twelve-byte header; the settings area is filled by
      // WriteProjectSettings.
      if (!File.Exists(m_FileName))
      {
        // Base Case: New project file.
        m_Logger.Trace("File doesn't exit.");

        try
        {
          using (FileStream fs = File.Create(m_FileName))
          {
            // Start with a prettified start sequence.
            const string prefix = c_StartSequence + c_CurrentProtocolVersion;
            // "PaveProj" plus "0002" is exactly c_HeaderLength bytes, which the reader relies on.
            byte[] buffer = Encoding.ASCII.GetBytes(prefix);
            fs.Write(buffer, 0, buffer.Length);

            m_ProtocolVersion = int.Parse(c_CurrentProtocolVersion);
          }

          m_Logger.Trace("File created.");
        }
        catch (Exception ex)
        {
          throw new OpenException(string.Format("Could not open {0}.", ProjectStreamName), ex, this);
        }
      }
      else
      {
        // We are dealing with a specific format.
        lock (this)
        {
          try
          {
            using (FileStream fs = File.OpenRead(m_FileName))
            {
              // Files shorter than the header return without setting m_IsOpen, so the stream stays
              // closed.
              if (fs.Length < c_HeaderLength)
                return;

              //v2 format?
              var buffer = new byte[c_HeaderLength];
              fs.Read(buffer, 0, c_HeaderLength);

              string readFileStartSequence = Encoding.ASCII.GetString(buffer, 0, c_HeaderLength);

              if (readFileStartSequence.StartsWith(c_StartSequence))
              {
                string protocolVersion = readFileStartSequence.Substring(c_StartSequence.Length);

                // Throws if the four version characters are not numeric; this is wrapped in an
                // OpenException.
                m_ProtocolVersion = int.Parse(protocolVersion);
              }
              else if (readFileStartSequence.StartsWith("[BINLOGFILE]"))
              {
                // Legacy files are treated as holding data and the rest of the detection is
                // skipped.
                m_WasCreatedByPaveDataLogger = true;
                m_ContainsData = true;

                m_Logger.Trace("File was created by PaveDataLogger.");

                return;
              }

              // Another "PaveProj" version, or a file with no known header (left at version 1), has
              // no formatter, so its reads and appends would fail; it is refused here.
              if (m_ProtocolVersion != 2)
                throw new NotSupportedException(string.Format("Protocol version {0} is not supported.", m_ProtocolVersion));

              // Detect whether we have data or not.
              if (fs.Length > c_ProjectSettingsMaxSize)
                m_ContainsData = true;
            }
          }
          catch (Exception ex)
          {
            throw new OpenException(string.Format("Could not open {0}.", ProjectStreamName), ex, this);
          }
        }
      }

      m_ReadPosition = c_ProjectSettingsMaxSize;
      m_ReadChecksum = null;
      m_IsOpen = true;

      m_Logger.Trace("Open finished!");
    }

    /// <summary>
    /// Reads the project settings.
    /// </summary>
    public ProjectSettings ReadProjectSettings()
    {
      // Special cases: Project file not opened, written by PaveDataLogger or is write-only.
      if (!m_IsOpen || m_WasCreatedByPaveDataLogger || !CanRead || !File.Exists(m_FileName))
        return null;

      lock (this)
      {
        using (var fs = new FileStream(m_FileName, FileMode.Open, FileAccess.Read))
        {
          BinaryFormatter binFmt = CreateFormatterForProjectSettings(fs);
          object obj = binFmt.Deserialize();

          if (obj is ProjectSettingsV8)
          {
            var settings = (ProjectSettingsV8) obj;
            m_Logger.Trace("Project Settings V8 successfully deserialized. FileName='{0}'", m_FileName);
            
            return settings;
          }

          if (obj is ProjectSettingsV7)
          {
            var settings = (ProjectSettingsV7) obj;
            m_Logger.Trace("Project Settings V7 successfully deserialized. FileName='{0}'", m_FileName);
            
            return settings;
          }

          if (obj is ProjectSettings)
          {
            var settings = (ProjectSettings) obj;

            // Base settings are re-tagged as local time; the newer versions are returned
            // unchanged.
            settings.CreationDate = new DateTime(settings.CreationDate.Ticks, DateTimeKind.Local);
            settings.StartTime = new DateTime(settings.StartTime.Ticks, DateTimeKind.Local);

            m_Logger.Trace("Project Settings successfully deserialized. FileName='{0}'", m_FileName);

            return settings;
          }

          if (obj == null)
            m_Logger.Trace("File doesn't contain Project Settings. File is empty. FileName='{0}'", m_FileName);
          else
            m_Logger.Error("Project Settings could not be deserialized. FileName='{0}'", m_FileName);

          return null;
        }
      }
    }

    private BinaryFormatter CreateFormatterForProjectSettings(Stream fs)
    {
      // Only protocol version 2 gets a formatter; Open refuses files of any other version.
      if (m_ProtocolVersion == 2)
      {
        m_Logger.Trace("Creating SerTypesSerializer...");
        // Settings always start directly after the header.
        fs.Position = c_HeaderLength;

        return new SerTypesSerializer(fs);
      }

      return null;
    }

    private BinaryFormatter CreateFormatterForData(Stream fs)
    {
      if (m_ProtocolVersion == 2)
        return new SerTypesSerializer(fs);

      return null;
    }

    private BinaryFormatter CreateFormatterForData(Stream fs, byte[] lastChecksum)
    {
      if (m_ProtocolVersion == 2)
        return new SerTypesSerializer(fs, lastChecksum);

      return null;
    }

    /// <summary>
    /// Writes the project settings.
    /// </summary>
    /// <param name="newSettings">The new settings.</param>
    public void WriteProjectSettings(ProjectSettings newSettings)
    {
      if (!m_IsOpen)
        return;

      // Guard condition.
      if (newSettings == null)
        throw new ArgumentNullException("Settings must be not null!");

      if (m_WasCreatedByPaveDataLogger)
        throw new WriteToLegacyFileException("Writing project settings to a log file created using PaveDataLogger is not supported!");

      m_Logger.Trace("Waiting for lock being released...");

      lock (this)
      {
        m_Logger.Trace("Writing ProjectSettings... FileName='{0}'", m_FileName);
        using (var fs = new FileStream(m_FileName, FileMode.Open, FileAccess.Write))
        {
          BinaryFormatter binWriter = CreateFormatterForProjectSettings(fs);

          m_Logger.Trace("Serializing Project Setting...");
          binWriter.Serialize(newSettings);

          m_Logger.Trace("Filling zeros ({0})...", (c_ProjectSettingsMaxSize - fs.Position));

          // Pads the settings area out to c_ProjectSettingsMaxSize so data always begins at that
          // offset; settings larger than this make the array size negative and throw.
          var zeros =
            new byte[c_ProjectSettingsMaxSize - fs.Position];

          fs.Write(zeros, 0, zeros.Length);

          m_Logger.Trace("ProjectSettings serialized.");
        }
      }
    }

    /// <summary>
    /// Appends a data object.
    /// </summary>
    /// <param name="dataObject">The data object to be appended.</param>
    public void Append(object dataObject)
    {
      // Objects passed while closed or when null are dropped silently.
      if (!m_IsOpen || !CanWrite)
        return;

      if (dataObject == null)
        return;

      lock (m_ObjectsReadyToWrite)
      {
        m_ObjectsReadyToWrite.Enqueue(dataObject);

        if (m_WriteTimer != null)
          return;

        // The timer is created lazily on the first queued object.
        m_WriteTimer = new Timer(Handle_WriteTimer_Tick, null,
          m_WriteInterval, m_WriteInterval);
      }
    }

    /// <summary>
    /// Appends the specified source array.
    /// </summary>
    /// <param name="sourceArray">The source array.</param>
    /// <param name="startIndex">The start index.</param>
    /// <param name="count">The count.</param>
    public void Append(object[] sourceArray, int startIndex, int count)
    {
      if (sourceArray == null)
        throw new ArgumentNullException("SourceArray");

      if (startIndex >= sourceArray.Length)
        throw new ArgumentOutOfRangeException("StartIndex");

      // A negative count passes these checks and simply appends nothing.
      if ((startIndex + count) > sourceArray.Length)
        throw new ArgumentOutOfRangeException("Count");

      int end = startIndex + count;

      // Holding the queue lock keeps the whole range contiguous against other Append calls that
      // take this lock.
      lock (m_ObjectsReadyToWrite)
      {
        for (int i = startIndex; i < end; i++)
        {
          if (sourceArray[i] != null)
            Append(sourceArray[i]);
        }
      }
    }

    /// <summary>
    /// Reads the next object after the settings area; null at the end of the file.
    /// </summary>
    public object Read()
    {
      if (!m_IsOpen || m_WasCreatedByPaveDataLogger || !File.Exists(m_FileName))
        return null;

      lock (this)
      {
        using (var fs = new FileStream(m_FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        {
          if (m_ReadPosition >= fs.Length)
            return null;

          fs.Position = m_ReadPosition;
          object obj = CreateFormatterForData(fs, m_ReadChecksum).Deserialize();

          // The last four bytes of the record just read carry the checksum the next one continues.
          m_ReadPosition = fs.Position;
          m_ReadChecksum = new byte[4];
          fs.Position = m_ReadPosition - 4;
          fs.Read(m_ReadChecksum, 0, 4);
          return obj;
        }
      }
    }

    /// <summary>
    /// Asynchronously starts to read the Objects from the stream.
    /// </summary>
    /// <param name="objectReadCallback">
    /// Callback delegate indicating that an Object is read.
    /// </param>
    /// <returns></returns>
    public IAsyncOperationStatus BeginRead(OnObjectReadDelegate objectReadCallback)
    {
      if (objectReadCallback == null)
        throw new ArgumentNullException();

      if (!IsOpen)
        throw new InvalidOperationException("Project stream not opened.");

      if (!File.Exists(m_FileName))
        throw new FileNotFoundException(m_FileName + " doesn't exist");

      var readState = new AsyncReadState();
      readState.Status = new AsyncOperationStatus(this);
      readState.ObjectReadCallback = objectReadCallback;

      // The returned status is updated from a pool thread; the callback runs on that thread as
      // well.
      System.Threading.ThreadPool.QueueUserWorkItem(DoRead, readState);

      return readState.Status;
    }

    #endregion
  }

  /// <summary>
  /// An exception that is thrown when project setting are written to a file
  /// that was created using PaveDataLogger.
  /// </summary>
  public class WriteToLegacyFileException : ApplicationException
  {
    internal WriteToLegacyFileException(string message)
      :base(message)
    {}
  }
}
