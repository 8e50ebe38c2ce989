/*
 * Lifecycle of an analyser module: Init with the project manager, expose views, build report data,
 * then ShutDown. The generic form adds data of type T for the complete project.
 */
using System;

using TELVORIX.PaveIR.PPM.SDK.Report;
using System.Windows.Forms;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
	public interface IProjectAnalyserModule
	{
		event EventHandler OnNoDataAvailable;

		void Init(IProjectManager projectManager);

        IModuleView[] Views { get; }

        ModuleElement CreateReportData();

		string Name { get; }

		void ShutDown();
	}

	public interface IProjectAnalyserModule<T> : IProjectAnalyserModule
	{
		T GetModuleDataForCompleteProject();
	}
}
