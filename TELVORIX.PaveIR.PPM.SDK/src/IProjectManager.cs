/*
 * Central access point for plugins, exposing settings, the available, loaded and current projects,
 * a filtered view of the current project, the renderer and unit conversion. Two events report
 * changes to the set of available projects and to project data.
 */
using System;
using TELVORIX.PaveIR.PPM.SDK.Data;
using TELVORIX.PaveIR.PPM.SDK.Rendering;
using TELVORIX.PaveIR.PPM.SDK.Units;

namespace TELVORIX.PaveIR.PPM.SDK
{
	/// <summary>
	/// The same delegate types IProjectDataProvider.OnProjectDataChanged.
	/// </summary>
	public delegate void ProjectsChangedEventHandler(object source, ProjectChangedEventArgs evt);


	public interface IProjectManager
	{
		event EventHandler OnAvailableProjectsChanged;

		event ProjectsChangedEventHandler OnProjectsChanged;





		ApplicationSettings ApplicationSettings
		{
			get;
		}

        UserPreferences UserPreferences
        {
            get;
        }

		ProjectMetaInformation[] AvailableProjects
		{
			get;
		}

		IProjectRenderer Renderer
		{
			get;
		}

		IProjectDataProvider CurrentProject
		{
			get;
		}

		IProjectDataProvider CurrentProjectFilterView
		{
			get;
		}

		IProjectDataProvider[] LoadedProjects
		{
			get;
		}

		IUnitConverterFactory UnitConverterFactory
		{
			get;
		}

		/// <summary>
		/// T must be a reference type.
		/// </summary>
		T GetModuleData<T>() where T : class;

		void SetScreedWidths(double baseWidth, double fixLeft, double fixRight);
	}
}
