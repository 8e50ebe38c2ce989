/*
 * Base for named analysis modules that own an analyser and a set of diagrams, and that raise
 * events when views are registered or deleted. The generic subclass ties the analyser and the
 * diagrams to one module data type. It runs an analysis either on the caller's thread or on a new
 * named thread that reports back through OnAnalysisFinished. An interlocked flag allows one
 * background run at a time; requests made while a run is active, or while the analyser reports
 * busy, are dropped rather than queued.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    public abstract class DataModule
    {
        #region Fields

        private string moduleName;

        #endregion

        public DataModule(string name)
        {
            moduleName = name;
        }

        public string Name
        {
            get { return moduleName; }
        }

        /// <summary>
        /// Built anew on each read through getDiagrams, so changing the returned list does not
        /// change the module's diagrams.
        /// </summary>
        public List<IModuleDiagram> Diagrams
        {
            get
            {
                return getDiagrams();
            }
        }

        protected abstract List<IModuleDiagram> getDiagrams();

        public AnalyserBase Analyser
        {
            get
            {
                return getAnalyser();
            }
        }

        protected abstract AnalyserBase getAnalyser();

        /// <summary>
        /// The subclass fills the module first, and the key is set to Name afterwards, so any key
        /// written during extraction is overwritten.
        /// </summary>
        public Report.ModuleElement createReportModule(IDataAccess data)
        {
            Report.ModuleElement module = new Report.ModuleElement();

            extractModuleReportData(module, data);
            module.key = Name;
            return module;
        }

        protected abstract void extractModuleReportData(TELVORIX.PaveIR.PPM.SDK.Report.ModuleElement module, IDataAccess data);

        public abstract void analyseDataAsync(IDataAccess dataAccess, object[] parameters);

        #region Event & EventHandler

        private event ViewHandler OnViewRegisteredHandler;

        /// <summary>
        /// The add and remove accessors forward to a private event, so only this class can raise
        /// it, through fireViewRegistered.
        /// </summary>
        public event ViewHandler OnNewViewRegistered
        {
            add
            {
                OnViewRegisteredHandler += value;
            }
            remove
            {
                OnViewRegisteredHandler -= value;
            }
        }

        private event ViewHandler OnViewDeletedHandler;

        public event ViewHandler OnViewDeleted
        {
            add
            {
                OnViewDeletedHandler += value;
            }
            remove
            {
                OnViewDeletedHandler -= value;
            }
        }

        /// <summary>
        /// The handlers run on whichever thread calls this method; with no subscribers nothing
        /// happens.
        /// </summary>
        protected void fireViewRegistered(IModuleDiagram view)
        {
            if (OnViewRegisteredHandler != null)
            {
                OnViewRegisteredHandler(this, view);
            }
        }

        protected void fireViewDeleted(IModuleDiagram view)
        {
            if (OnViewDeletedHandler != null)
            {
                OnViewDeletedHandler(this, view);
            }
        }

        #endregion
    }

    public abstract class DataModule<ModuleData> : DataModule
        where ModuleData : ModuleDataBase
    {
        #region Fields
        private AnalyserBase<ModuleData> analyser;

        #endregion
        
        #region events

        private event AnalysisFinishedDelegate<ModuleData> OnAnalysisFinishedHandler;

        public event AnalysisFinishedDelegate<ModuleData> OnAnalysisFinished
        {
            add
            {
                OnAnalysisFinishedHandler += value;
            }
            remove
            {
                OnAnalysisFinishedHandler -= value;
            }
        }

        #endregion

        #region Constructor

        /// <summary>
        /// This constructor leaves the module with the empty diagram list from the field
        /// initializer.
        /// </summary>
        public DataModule(string name, AnalyserBase<ModuleData> analyser)
            : base(name)
        {
            this.analyser = analyser;
        }

        /// <summary>
        /// A null diagram is skipped; the diagrams list already exists because field initializers
        /// run before the constructor body.
        /// </summary>
        public DataModule(string name, DiagramBase<ModuleData> diagram, AnalyserBase<ModuleData> analyser)
            : base(name)
        {
            if (diagram != null)
            {
                diagram.setParent(this);
                diagrams.Add(diagram);
            }
            this.analyser = analyser;
        }

        public DataModule(string name, List<DiagramBase<ModuleData>> diagrams, AnalyserBase<ModuleData> analyser)
            : base(name)
        {
            // The caller's list is kept rather than copied, so later changes to it affect the
            // module; a null list keeps the empty default.
            this.diagrams = diagrams ?? this.diagrams;
            if (diagrams != null)
            {
                foreach (DiagramBase<ModuleData> i in diagrams)
                {
                        i.setParent(this);
                }
            }
            this.analyser = analyser;
        }

        #endregion

        /// <summary>
        /// Copies the diagrams into a new list of the interface type on each call.
        /// </summary>
        protected override sealed List<IModuleDiagram> getDiagrams()
        {
            List<IModuleDiagram> i = new List<IModuleDiagram>();
            foreach (DiagramBase<ModuleData> d in diagrams)
            {
                i.Add(d);
            }
            return i;
        }


        /// <summary>
        /// Returns null when the module was built with a null analyser.
        /// </summary>
        protected override sealed AnalyserBase getAnalyser()
        {
            return analyser;
        }

        #region Methods

        /// <summary>
        /// These fields are shared between analyseDataAsync and the worker thread; analysisRunning
        /// is 0 when idle and 1 while a run is in flight.
        /// </summary>
        IDataAccess dataAccess;
        object[] analysisParameters;
        int analysisRunning;

        /// <summary>
        /// triggers the analysis of this module in a background thread. OnAnalysisFinished is raised when analysis completes
        /// </summary>
        public override void analyseDataAsync(IDataAccess dataAccess, object[] parameters)
        {
            // With no analyser the request is ignored and no finished event is raised.
            if (analyser == null)
            {
                return;
            }
            // CompareExchange switches the flag from 0 to 1 in one atomic step; if it was already
            // 1, another run is in flight. When IsBusy is true the flag is left untouched.
            if (analyser.IsBusy || Interlocked.CompareExchange(ref analysisRunning, 1, 0) != 0)
            {
                return;
            }
            // Stored before the thread starts so the worker can read them; a second call cannot
            // overwrite them mid-run, because it returns at the flag check.
            this.dataAccess = dataAccess;
            this.analysisParameters = parameters;
            // A module named Speed, for example, gets a thread named Mod_Speed_Analyse.
            new Thread(new ThreadStart(doAnalysis)){Name= "Mod_" + Name + "_Analyse"}.Start();
        }

        /// <summary>
        /// analyses the given data in the calling thread
        /// </summary>
        public ModuleData analyseData(IDataAccess dataAccess, object[] parameters)
        {
            // Runs on the caller's thread, ignores the running flag and raises no event; with no
            // analyser it returns null, since ModuleData is a class type.
            if (analyser == null)
            {
                return default(ModuleData);
            }
            ModuleData data;
            data = analyser.analyseDataSync(dataAccess, parameters);
            return data;
        }

        private void doAnalysis()
        {
            // Checked again on the worker thread; if the analyser is busy, the flag is reset and
            // no event fires.
            if (analyser.IsBusy)
            {
                Interlocked.Exchange(ref analysisRunning, 0);
                return;
            }
            bool valid = true;
            
            // An exception from DoWork is written to the console and marks the result invalid;
            // Result is still read and the event still fires.
            try
            {
                analyser.DoWork(dataAccess, analysisParameters);
            }
            catch (System.Exception ex)
            {
                System.Console.WriteLine(ex.Message + ": " + ex.StackTrace);
                valid = false;
            }
            ModuleData result = (ModuleData)analyser.Result;
            // Copied before the flag is cleared, because once the flag is 0 a new analyseDataAsync
            // call can overwrite dataAccess.
            IDataAccess finishedData = dataAccess;
            // The flag is cleared before handlers run, so a handler can start the next analysis.
            Interlocked.Exchange(ref analysisRunning, 0);
            if (OnAnalysisFinishedHandler != null)
            {
                // Handlers run on the worker thread, not on the thread that requested the
                // analysis.
                OnAnalysisFinishedHandler(result, valid, finishedData);
            }
        }

        #region View handling

        List<DiagramBase<ModuleData>> diagrams = new List<DiagramBase<ModuleData>>();

        /// <summary>
        /// No duplicate check is made, so registering the same diagram twice adds it twice.
        /// </summary>
        public void RegisterNewView(DiagramBase<ModuleData> diagram)
        {
            diagrams.Add(diagram);
            diagram.setParent(this);
            fireViewRegistered(diagram);
        }

        /// <summary>
        /// The deleted event fires even when the diagram was not in the list; Remove drops only its
        /// first occurrence.
        /// </summary>
        public void DeleteView(DiagramBase<ModuleData> diagram)
        {
            if (diagrams.Contains(diagram))
            {
                diagrams.Remove(diagram);
            }
            fireViewDeleted(diagram);
        }

        #endregion

        #endregion
    }
}
