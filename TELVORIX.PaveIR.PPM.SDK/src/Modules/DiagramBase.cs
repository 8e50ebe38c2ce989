using System;
using System.Drawing;
using System.Windows.Forms;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    /// <summary>
    /// WinForms view of a DataModule's results; DataModule hands itself over through setParent.
    /// </summary>
    public abstract class DiagramBase<T> : UserControl, IModuleDiagram where T : ModuleDataBase
    {
        private DataModule m_ParentModule;

        public event NoDiagramDataAvailableHandler OnNoDataAvailable;

        public abstract void Update(IDataAccess dataAccess);

        public virtual Icon DisplayIcon { get { return null; } }

        public virtual string DisplayName { get { return m_ParentModule != null ? m_ParentModule.Name : Name; } }

        /// <summary>
        /// No control of the base view exports images.
        /// </summary>
        public virtual Control[] getShadowControls() { return new Control[0]; }

        public DataModule ParentModule { get { return m_ParentModule; } }

        internal void setParent(DataModule parent) { m_ParentModule = parent; }

        protected void fireNoDataAvailable()
        {
            if (OnNoDataAvailable != null) OnNoDataAvailable(this);
        }
    }
}
