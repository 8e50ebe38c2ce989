namespace TELVORIX.PaveIR.PPM.Strings
{
    using System;
    using System.Globalization;
    using System.Resources;
    using System.Collections.Generic;
    using System.Reflection;
    using System.IO;
    using NLog;


    /// <summary>
    /// class Strings reads the strings resource of the current culture 
    /// </summary>
    public class Strings
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
        private ResourceManager m_StringResources;     // Resource manager to load string resources

        private CultureInfo m_DefaultCulture = CultureInfo.CurrentCulture;
        public CultureInfo UsedCulture
        {
            get
            {
                return  m_DefaultCulture;
            }
            set
            {
                m_DefaultCulture = value;
            }
        }

        private Dictionary<string, string> locatedResources = new Dictionary<string, string>();
        public string[] LocatedCultures
        {
            get
            {
                List<string> cultures = new List<string>();
                cultures.AddRange(locatedResources.Keys);
                return cultures.ToArray();
            }
        }

        public string getCultureLanguageName(string culture)
        {
            if (locatedResources.ContainsKey(culture))
            {
                return locatedResources[culture];
            }
            else
            {
                return "???";
            }
        }

        public List<string> GetAllKeys(string culture)
        {
            // Load a language pack according to the culture
            ResourceSet resourceSet = this.m_StringResources.GetResourceSet(new CultureInfo(culture), true, false);

            // To save the keys
            List<string> allKeys = new List<string>();
            if (resourceSet == null)
            {
                return allKeys;
            }
            // To parse the keys from the resources sets
            foreach (System.Collections.DictionaryEntry entry in resourceSet)
            {
                if (entry.Key is string)
                {
                    allKeys.Add((string)entry.Key);
                }
            }

            // Return all read keys
            return allKeys;
        }

        private Strings()
        {
            Assembly myAssembly = Assembly.GetExecutingAssembly();
            m_StringResources = new ResourceManager("TELVORIX.PaveIR.PPM.Strings.Strings", myAssembly);

            //Locate supported languages
            try
            {

                //look in the directory of the executing assembly
                string executingAssembly = myAssembly.Location;
                string parentDir = Path.GetDirectoryName(executingAssembly);

                //Locate language subfolders and get language names from resource files
                foreach (string dir in Directory.GetDirectories(parentDir))
                {
                    try
                    {
                        DirectoryInfo di = new DirectoryInfo(dir);
                        string currentCode = di.Name;
                        string currentLanguage = m_StringResources.GetString("OwnLanguageCaption", new CultureInfo(currentCode));

                        locatedResources[currentCode] = currentLanguage;
                    }
                    catch (Exception) { }
                }
            }
            catch (Exception)
            {
                //if something goes wrong, provide only the most common languages
                locatedResources.Clear();
                locatedResources["en-us"] = "English";
                locatedResources["de"] = "Deutsch";
            }
        }

        /// <summary>
        /// Instante middleware, Singlton pattern
        /// </summary>
        /// <returns>Singlton Instance</returns>
        public static Strings GetInstance()
        {
            if (m_Instance == null)
            {
                m_Instance = new Strings();
            }
            return m_Instance;
        }

        private static Strings m_Instance;

        /// <summary>
        ///  Returns a localized string in the application's current culture.
        /// </summary>
        /// <param name="resName">String resource, which shall be localized</param>
        /// <returns>Returns the localized string</returns>
        public static string GetLocalizedString(string resName)
        {
            return GetInstance().GetString(resName);
        }

        /// <summary>
        ///  Returns a localized string in the application's current culture.
        /// </summary>
        /// <param name="resName">resource string, which shall be localized</param>
        /// <returns>Returns the localized string</returns>
        public string GetString(string resName)
        {
            try
            {
                return m_StringResources.GetString(resName, m_DefaultCulture);
            }
            catch (MissingManifestResourceException)
            {
                logger.Warn("String resources for culture " + CultureInfo.CurrentCulture.Name + " not available.");
                logger.Debug("Now using string resources of culture: " + m_DefaultCulture.Name + ".");

                try
                {
                    return m_StringResources.GetString(resName, new CultureInfo("en-us"));
                }
                catch (MissingManifestResourceException)
                {
                    return "????";
                }
            }
        }

        /// <summary>
        ///  Returns a localized string in the specified culture.
        /// </summary>
        /// <param name="resName">String resourcethat shall be localized</param>
        /// <param name="defaultString">defaultString</param>
        /// <returns>Returns the localized string</returns>
        public string GetString(string resName, string defaultString)
        {
            try
            {
                return m_StringResources.GetString(resName, m_DefaultCulture);
            }
            catch (MissingManifestResourceException)
            {
                logger.Warn("String resources for culture " + m_DefaultCulture.Name + " not available.");
                logger.Debug("Return default string " + defaultString);
                return defaultString;
            }
        }
    }

}
