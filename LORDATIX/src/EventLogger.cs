/*
 * Writes log entries as XML fragments appended to one UTF-16 text file and, as a TraceListener,
 * takes trace output into that same file. The constructor trims an oversized file or makes the
 * missing folder. Each entry method builds a single element in memory, appends it in one call and
 * ignores any failure. AddError first passes exceptions through CleanException, which rebuilds IO
 * and access errors, and anything wrapping them, with a message taken from their HResult. The
 * cleaned exception also goes to an optional callback and the current Activity.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Xml;

namespace LORDATIX
{
	public sealed class EventLogger : TraceListener
	{
		/// <summary>
		/// The member name is written as the Type attribute by the string overload of AddError.
		/// </summary>
		public enum eEventType
		{
			None = 0,
			Critical = 1,
			Warning = 2,
			Information = 3
		}

		#region Data Members

		public string Filename {get; set;}

		public bool AllowTraceLogging {get; set;}

		public bool AllowErrorLogging {get; set;}

		/// <summary>
		/// Only the two-argument constructor sets this, so it is null otherwise; it receives each
		/// cleaned exception from AddError.
		/// </summary>
		private readonly Action<Exception> ExceptionLogger;

		#endregion

		#region Constructors/destructor

		public EventLogger(string asFile)
		{
			this.AllowTraceLogging = true;
			this.AllowErrorLogging = true;

			this.Filename = asFile;

			// An existing file is only trimmed here. For a missing file only its folder is made,
			// and the file itself comes from the first append.
			if (File.Exists(this.Filename))
			{
				// Any failure in reading or rewriting is ignored, so a trim problem never stops
				// construction.
				try
				{
					FileInfo info = new FileInfo(this.Filename);
					if (info.Length > 400000) // Trim the file to about 200,000 chars once it passes 400,000 bytes
					{
						int start = 0;
						string content = File.ReadAllText(asFile);
						// Steps from one entry break to the next until fewer than 200,000 chars
						// remain after it. With 300,000 chars, the loop stops at the first break
						// past char 100,000. The search starts at index 1, since start begins at
						// 0.
						do
						{
							// Find xml starting tags and not inner xml tags - this is ok beause the strings are
							// written by the .NET function so the format will always be the same.
							start = content.IndexOf("\r\n<", start + 1, StringComparison.Ordinal);
						} while (start != -1 && content.Length - start >= 200000);
						// If no such break exists, the file is left as it is. Otherwise the text
						// after the "\r\n" is rewritten, so the kept part begins with a whole
						// element.
						if (start != -1)
							File.WriteAllText(asFile, content.Substring(start + 2), Encoding.Unicode);
					}
				}
				catch (Exception)
				{
				}
			}
			else
			{
				// Make sure that the folder exists so that we can save to it.
				string folder = Path.GetDirectoryName(asFile);
				// GetDirectoryName returns an empty string for a bare file name, and
				// Directory.CreateDirectory throws on that, so an empty folder (the current
				// directory) is not created.
				if (!string.IsNullOrEmpty(folder) && !Directory.Exists(folder))
				{
					Directory.CreateDirectory(folder);
				}
			}
		}

		public EventLogger(string asFile, Action<Exception> aoExceptionLogger) : this(asFile)
		{
			// Chains to the file constructor first, so trimming or folder creation is done before
			// the callback is stored.
			this.ExceptionLogger = aoExceptionLogger;
		}

		#endregion

		/// <summary>
		///     Record the exception.
		/// </summary>
		/// <param name="exception"></param>
		public void AddError(Exception exception)
		{
			// Disabled error logging or a null exception writes nothing and also skips the
			// callback and the activity.
			if (!this.AllowErrorLogging || exception == null)
				return;

			// Cleaning comes first so the file, the callback and the activity all see the same
			// rebuilt exception.
			Exception cleanEx = EventLogger.CleanException(exception);

			//Write the error to file
			XmlWriterSettings settings = new XmlWriterSettings();
			// With CheckCharacters off, characters invalid in XML pass through instead of
			// throwing. Fragment conformance allows a lone element with no document around it,
			// which lets entries be appended one after another.
			settings.CheckCharacters = false;
			settings.CloseOutput = true;
			settings.ConformanceLevel = ConformanceLevel.Fragment;
			settings.Encoding = Encoding.Unicode;
			settings.Indent = true;
			// Together with Indent this puts each attribute on its own line for error entries;
			// trace entries keep theirs on one line.
			settings.NewLineOnAttributes = true;
			settings.NewLineHandling = NewLineHandling.None;
			try
			{
				StringBuilder builder = new StringBuilder();
				using (XmlWriter xmlWriter = XmlWriter.Create(builder, settings))
				{
					xmlWriter.WriteStartElement("Event");
					xmlWriter.WriteAttributeString("Date", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
					xmlWriter.WriteAttributeString("Source", cleanEx.Source);
					xmlWriter.WriteAttributeString("Description", cleanEx.Message);
					xmlWriter.WriteElementString("StackTrace", EventLogger.AggregateStackTraces(cleanEx));
					xmlWriter.WriteEndElement();
					// The trailing newline ends each entry so the next one starts on a fresh line.
					// Where the newline is "\r\n", this is the break the constructor's trim search
					// looks for.
					xmlWriter.WriteWhitespace(Environment.NewLine);
					xmlWriter.Flush();
				}

				// The append creates the file if it is missing and writes the whole entry at once,
				// after the writer has been disposed.
				File.AppendAllText(this.Filename, builder.ToString(), Encoding.Unicode);
			}
			catch (Exception)
			{
			}
			finally
			{
				// This runs even when formatting or writing failed, so the callback and the
				// activity still get the exception.
				this.ExceptionLogger?.Invoke(cleanEx);

				var activity = Activity.Current;
				if (activity != null)
				{
					// Marks the ambient Activity, when one is present, as failed and records the
					// cleaned exception on it.
					activity.SetStatus(ActivityStatusCode.Error);

					activity.AddException(cleanEx);
				}
			}
		}

		/// <summary>
		///     Add an error to the log.
		/// </summary>
		/// <param name="asSource"></param>
		/// <param name="asMethod"></param>
		/// <param name="asParameters"></param>
		/// <param name="aiEventType"></param>
		/// <param name="asDescription"></param>
		/// <param name="asStackTrace"></param>
		public void AddError(string asSource, string asMethod, string asParameters, eEventType aiEventType, string asDescription, string asStackTrace)
		{
			XmlWriter xmlWrite = null;
			XmlWriterSettings settings = new XmlWriterSettings();

			// Nothing is written when error logging is off. Unlike the exception overload, this
			// one never calls the callback or touches the Activity.
			if (!this.AllowErrorLogging)
				return;

			StringBuilder builder = new StringBuilder();
			try
			{
				settings.CheckCharacters = false;
				settings.CloseOutput = true;
				settings.ConformanceLevel = ConformanceLevel.Fragment;
				settings.Encoding = Encoding.Unicode;
				settings.Indent = true;
				settings.NewLineOnAttributes = true;
				settings.NewLineHandling = NewLineHandling.None;
				xmlWrite = XmlWriter.Create(builder, settings);
				xmlWrite.WriteStartElement("Event");
				xmlWrite.WriteAttributeString("Date", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
				xmlWrite.WriteAttributeString("Source", asSource);
				xmlWrite.WriteAttributeString("Method", asMethod);
				xmlWrite.WriteAttributeString("Parameters", asParameters);
				// Written as the enum name, e.g. "Warning" for eEventType.Warning.
				xmlWrite.WriteAttributeString("Type", aiEventType.ToString());
				xmlWrite.WriteAttributeString("Description", asDescription);
				xmlWrite.WriteElementString("StackTrace", asStackTrace);
				xmlWrite.WriteEndElement();
				xmlWrite.WriteWhitespace(Environment.NewLine);
				xmlWrite.Flush();
				File.AppendAllText(this.Filename, builder.ToString(), Encoding.Unicode);
			}
			catch (Exception)
			{
			}
			finally
			{
				if (xmlWrite != null)
				{
					xmlWrite.Close();
				}
			}
		}

		/// <summary>
		///     Add a trace entry to the log.
		/// </summary>
		/// <param name="asSource"></param>
		/// <param name="asMethod"></param>
		public void AddTrace(string asSource, [CallerMemberName] string asMethod = "")
		{
			// CallerMemberName fills asMethod with the calling member's name when it is omitted.
			// The empty parameters mean no Parameters attribute is written.
			this.AddTrace(asSource, asMethod, string.Empty);
		}

		/// <summary>
		///     Add a trace entry to the log.
		/// </summary>
		/// <param name="asSource"></param>
		/// <param name="asMethod"></param>
		/// <param name="asParameters"></param>
		public void AddTrace(string asSource, string asMethod, string asParameters)
		{
			if (this.AllowTraceLogging)
			{
				XmlWriter xmlWrite = null;
				XmlWriterSettings settings = new XmlWriterSettings();
				StringBuilder builder = new StringBuilder();
				try
				{
					settings.CheckCharacters = false;
					settings.CloseOutput = true;
					settings.ConformanceLevel = ConformanceLevel.Fragment;
					settings.Encoding = Encoding.Unicode;
					settings.Indent = true;
					settings.NewLineOnAttributes = false;
					settings.NewLineHandling = NewLineHandling.None;
					xmlWrite = XmlWriter.Create(builder, settings);
					xmlWrite.WriteStartElement("Trace");
					xmlWrite.WriteAttributeString("Date", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
					xmlWrite.WriteAttributeString("Source", asSource);
					xmlWrite.WriteAttributeString("Method", asMethod);

					// Empty parameters leave the attribute out entirely rather than writing an
					// empty value.
					if (asParameters.Length > 0)
					{
						xmlWrite.WriteAttributeString("Parameters", asParameters);
					}

					xmlWrite.WriteEndElement();
					xmlWrite.WriteWhitespace(Environment.NewLine);
					xmlWrite.Flush();
					File.AppendAllText(this.Filename, builder.ToString(), Encoding.Unicode);
				}
				catch (Exception)
				{
				}
				finally
				{
					if (xmlWrite != null)
					{
						xmlWrite.Close();
					}
				}
			}
		}

		private static string AggregateStackTraces(Exception exception)
		{
			if (exception == null)
				return "";

			string trace = "";
			if (exception.InnerException != null)
			{
				// Recurses to the innermost exception first, so the text reads from the root cause
				// outward. For Outer wrapping Inner, the result is Inner's type, message and
				// trace, then the end marker, then Outer's.
				trace = EventLogger.AggregateStackTraces(exception.InnerException) + " \r\n   --- End of inner exception stack trace ---";
			}

			trace += "\r\n" + exception.GetType().FullName + ": " + exception.Message + "\r\n" +
					 exception.StackTrace;

			return trace;
		}

		private static bool CanCleanException(Exception exception)
		{
			if (exception == null)
				return false;

			// Because "is" is used, types derived from these two also count as cleanable.
			return exception is IOException ||
				   exception is UnauthorizedAccessException;
		}

		private static Exception CleanException(Exception exception)
		{
			if (exception == null)
				return null;

			// Works bottom-up: the inner chain is cleaned before this level decides whether to
			// rebuild itself.
			Exception innerCleanedException = EventLogger.CleanException(exception.InnerException);

			if (EventLogger.CanCleanException(exception))
			{
				return new CleanedException(exception, CreateCleanMessage(exception), innerCleanedException);
			}

			// A level that is not cleanable is still rebuilt when something inside it was, so the
			// cleaned inner stays in the returned chain. An ArgumentException wrapping an
			// IOException gives two rebuilt levels, while an ArgumentException alone is returned
			// unchanged.
			if (innerCleanedException is CleanedException)
			{
				return new CleanedException(exception, CreateCleanMessage(exception), innerCleanedException);
			}

			return exception;
		}

		public void Clear()
		{
			// Deletes the whole log, and any failure is ignored.
			if (File.Exists(this.Filename))
			{
				try
				{
					File.Delete(this.Filename);
				}
				catch (Exception)
				{
				}
			}
		}

		/// <summary>
		/// Trace listener output becomes a Trace element with a Message attribute. It depends on
		/// AllowTraceLogging, not on the error flag.
		/// </summary>
		public override void Write(string message)
		{
			if (this.AllowTraceLogging)
			{
				XmlWriterSettings settings = new XmlWriterSettings();

				settings.CheckCharacters = false;
				settings.CloseOutput = true;
				settings.ConformanceLevel = ConformanceLevel.Fragment;
				settings.Encoding = Encoding.Unicode;
				settings.Indent = true;
				settings.NewLineOnAttributes = false;
				settings.NewLineHandling = NewLineHandling.None;
				try
				{
					StringBuilder builder = new StringBuilder();
					using (XmlWriter xmlWriter = XmlWriter.Create(builder, settings))
					{
						xmlWriter.WriteStartElement("Trace");
						xmlWriter.WriteAttributeString("Date", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
						xmlWriter.WriteAttributeString("Message", message);
						xmlWriter.WriteEndElement();
						xmlWriter.WriteWhitespace(Environment.NewLine);
						xmlWriter.Flush();
					}

					File.AppendAllText(this.Filename, builder.ToString(), Encoding.Unicode);
				}
				catch (Exception)
				{
				}
			}
		}

		public override void WriteLine(string message)
		{
			// Produces the same entry as Write, because every entry already ends with a newline.
			Write(message);
		}
		
		private static string CreateCleanMessage(Exception exception)
		{
			// Replaces the exception's own Message with the type name followed by the runtime's
			// text for its HResult.
			return exception.GetType().FullName + ": " + ErrorHelpers.MessageFromHResult(exception.HResult);
		}

	}
}
