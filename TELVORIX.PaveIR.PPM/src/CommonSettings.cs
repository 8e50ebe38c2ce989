/*
 * Keeps a per-user singleton of application settings (language, whether GPS-calculated distances
 * are used, and a skipped version) in memory and mirrors them to a text file with one "key;value"
 * pair per line. Each property getter first re-reads the file, so the file's values overwrite what
 * is in memory. Each setter stores the value and then rewrites the whole file from every field.
 * Read and write failures are caught and ignored, so the last in-memory values remain in use.
 */
using System;
using System.IO;
using System.Resources;
using System.Reflection;
using System.Windows.Forms;

namespace TELVORIX.PaveIR.PPM
{
    public class CommonSettings
    {
        /// <summary>
        /// The file sits one directory above Application.UserAppDataPath.
        /// </summary>
        string m_CommonSettingsFileName = Path.Combine(Application.UserAppDataPath, "..", "CommonSettings.txt");

        /// <summary>
        /// These defaults stay in effect until a file is read; m_skippedVersion starts as null.
        /// </summary>
        private CommonSettings()
        {
            Assembly myAssembly = Assembly.GetExecutingAssembly();
            m_CommonSettingsResources = new ResourceManager("TELVORIX.PaveIR.PPM.CommonSettings", myAssembly);
            m_Language = "en-us";
            m_UseGPSCalculatedDistances = false;
        }

        /// <summary>
        /// Instante middleware, Singlton pattern
        /// </summary>
        /// <returns>Singlton Instance</returns>
        public static CommonSettings GetInstance()
        {
            // Only the first call constructs the instance; later calls return the same object.
            if (m_Instance == null)
            {
                m_Instance = new CommonSettings();
            }
            return m_Instance;
        }

        /// <summary>
        /// property Language
        /// </summary>
        public string Language
        {
            get
            {
                // A missing or unreadable file leaves the current in-memory value unchanged.
                ReadCommonSettings();
                return m_Language;
            }
            set
            {
                m_Language = value;
                WriteCommonSettings();
            }
        }

        /// <summary>
        /// property SkippedVersion
        /// </summary>
        public Version SkippedVersion
        {
            get
            {
                ReadCommonSettings();
                return m_skippedVersion;
            }
            set
            {
                m_skippedVersion = value;
                WriteCommonSettings();
            }
        }

        public int FilterLevel
        {
            get
            {
                return 0;
            }
            set
            {
            }
        }

        public bool UseGPSCalculatedDistances
        {
            get
            {
                ReadCommonSettings();
                return m_UseGPSCalculatedDistances;
            }
            set
            {
                m_UseGPSCalculatedDistances = value;
                WriteCommonSettings();
            }
        }

        public void WriteCommonSettings()
        {
            try
            {
                // This overwrites the file; if opening or writing throws, the setter's new value
                // is kept only in memory.
                using (StreamWriter sw = new StreamWriter(m_CommonSettingsFileName))
                {
                    sw.WriteLine("{0};{1}", "Language", m_Language);
                    sw.WriteLine("{0};{1}", "UseGPSCalculatedDistances", m_UseGPSCalculatedDistances);
                    // With no skipped version the key is left out, and a later read then keeps
                    // whatever value is already in memory.
                    if (m_skippedVersion != null)
                    {
                        sw.WriteLine("{0};{1}", "SkippedVersion", m_skippedVersion);
                    }
                }
            }
            catch (Exception)
            { }
        }

        public void ReadCommonSettings()
        {
            try
            {
                using (StreamReader sr = new StreamReader(m_CommonSettingsFileName))
                {
                    while (!sr.EndOfStream)
                    {
                        string line = sr.ReadLine();
                        string[] items = line.Split(new char[] { ';' });
                        // Lines without exactly one ';' are skipped, so a value that itself
                        // contains ';' is never loaded; unknown keys are ignored.
                        if (items.Length == 2)
                        {
                            if (items[0] == "Language")
                            {
                                m_Language = items[1];
                            }
                            if (items[0] == "UseGPSCalculatedDistances")
                            {
                                // A value that is neither "True" nor "False" (ignoring case)
                                // throws here, and the outer catch stops reading any later lines.
                                m_UseGPSCalculatedDistances = Convert.ToBoolean(items[1]);
                            }
                            if (items[0] == "SkippedVersion")
                            {
                                // A malformed version string throws here, so lines read earlier
                                // keep their effect and later lines are not applied.
                                m_skippedVersion = new Version(items[1]);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            { }
        }

        private ResourceManager m_CommonSettingsResources;     // Resource manager to load string resources
        private static CommonSettings m_Instance;
        private string m_Language;
        private bool m_UseGPSCalculatedDistances;
        private Version m_skippedVersion;
    }
}
