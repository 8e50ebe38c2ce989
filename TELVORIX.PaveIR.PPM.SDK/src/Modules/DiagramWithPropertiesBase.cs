/*
 * Base for diagrams that carry a properties object stored in a per-type file. The constructor
 * subscribes to the properties' change event and then loads the file through the abstract
 * ReadPropertiesFromFile. After that, each change runs OnPropertiesChanged, saves through
 * PersistProperties and re-raises PropertiesChanged on the diagram. DiagramPropertiesBase
 * subclasses start this chain by calling their firePropertiesChanged.
 */
using System;
using System.Windows.Forms;
using System.Xml.Serialization;
using TELVORIX.PaveIR.PPM.SDK.Modules;
using TELVORIX.PaveIR.PPM.SDK.Data;
using System.IO;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    public abstract class DiagramWithPropertiesBase<T, PropertiesType> : DiagramBase<T>, IWindowProperties 
        where T : ModuleDataBase
        where PropertiesType : DiagramPropertiesBase
    {
        public event EventHandler PropertiesChanged;
        protected PropertiesType properties;
        private string propertiesFilePath;

        protected abstract void OnPropertiesChanged();
        public abstract void PersistProperties(string fileName);
        public abstract void ReadPropertiesFromFile(string fileName);


        public DiagramWithPropertiesBase(PropertiesType properties)
        {
            this.properties = properties;
            if (properties != null) // may be null in case of reading result diagrams!
                properties.PropertiesChanged += new EventHandler(properties_PropertiesChanged);
            // The file is in the parent folder of Application.UserAppDataPath and is named after
            // the runtime type, e.g. "TemperatureDiagram.properties". ReadPropertiesFromFile is a
            // virtual call made from this base constructor, so it runs before the derived
            // constructor body has set any fields.
            propertiesFilePath = Path.Combine(Application.UserAppDataPath, "..", this.GetType().Name + ".properties");
            ReadPropertiesFromFile(propertiesFilePath);
        }

        public object GetProperties() { return this.properties; }

        public string WindowDisplayName { get { return base.DisplayName; } }

        /// <summary>
        /// The order matters: the diagram updates itself first, then saves, then notifies
        /// listeners, so listeners see the state that has already been saved.
        /// </summary>
        void properties_PropertiesChanged(object sender, EventArgs e) {
            OnPropertiesChanged();
            PersistProperties(propertiesFilePath);
            firePropertiesChanged();
        }

        protected void firePropertiesChanged() {
            if (PropertiesChanged != null) PropertiesChanged(this, EventArgs.Empty);
        }
    }

    public abstract class DiagramPropertiesBase
    {
        public event EventHandler PropertiesChanged;

        protected void firePropertiesChanged() {
            if (PropertiesChanged != null) PropertiesChanged(this, EventArgs.Empty);
        }

    }
}
