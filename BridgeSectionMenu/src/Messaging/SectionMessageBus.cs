/*
 * Static publish/subscribe hub that carries section selection, display, highlight and refresh
 * requests between parts of the add-in. Each Raise method builds an immutable EventArgs object and
 * invokes the matching static event synchronously on the caller's thread with a null sender. With
 * no subscribers the call does nothing. Overloads without surfaces pass null for both surfaces.
 * The static constructor starts the window management service the first time any member of the bus
 * is touched, so subscribing or raising is enough to bring it up.
 */
using System;
using System.Collections.Generic;
using Topomatic.Dwg.Entities;
using Topomatic.Sfc;
using Topomatic.Visualization.Runtime;
using System.Diagnostics;
using BridgeSectionMenu.Services;


namespace BridgeSectionMenu.Messaging
{
	public static class SectionMessageBus
	{
		/// <summary>
		/// Runs once, before the first subscription or raise. The catch keeps a failing Start from
		/// becoming a TypeInitializationException, which would make the whole bus unusable for the
		/// rest of the process.
		/// </summary>
		static SectionMessageBus()
		{
			// 초기화 시 서비스 자동 기동 (구독/생성 없이 호출해도 항상 서비스 활성화)
			try
			{
				SectionWindowManagementService.Instance.Start();
				Debug.WriteLine("[Bus] Service autostarted from MessageBus.");
			}
			catch (Exception ex)
			{
				Debug.WriteLine("[Bus] Autostart failed: " + ex);
			}
		}
		/// <summary>
		/// Handlers are held in a static delegate, so a subscriber that never unsubscribes stays
		/// reachable for the life of the process.
		/// </summary>
		public static event EventHandler<SectionSelectionEventArgs> SectionSelected;
		public static void RaiseSectionSelected(string[] modelIds)
		{
			// A null argument becomes an empty array, so handlers can iterate ModelIds without a
			// null check. A non-null array is passed as is, not copied.
			SectionSelected?.Invoke(null, new SectionSelectionEventArgs(modelIds ?? new string[] { }));
		}

		// New: show section-line model on new window for pier
		public static event EventHandler<ShowOnWindowSectionSelectedModelEventArgs> ShowOnWindowSectionSelectedModel;
		/// <summary>
		/// Same as the five-argument overload with both surfaces null.
		/// </summary>
		public static void RaiseShowOnWindowSectionSelectedModel(string pierId, DwgLine sectionLine, DwgModel3DElement model)
		{
			RaiseShowOnWindowSectionSelectedModel(pierId, sectionLine, model, null, null);
		}
		public static void RaiseShowOnWindowSectionSelectedModel(string pierId, DwgLine sectionLine, DwgModel3DElement model, Surface projectSurface, Surface groundSurface)
		{
			// The null-conditional invoke reads the delegate once, so removing a handler
			// concurrently cannot cause a NullReferenceException here. An exception from a handler
			// propagates to the caller and skips later handlers.
			ShowOnWindowSectionSelectedModel?.Invoke(null,
				new ShowOnWindowSectionSelectedModelEventArgs(pierId, sectionLine, model, projectSurface, groundSurface));
		}
		public static event EventHandler<ShowOnWindowAllSectionModelsEventArgs> ShowOnWindowAllSectionModels;
		public static void RaiseShowOnWindowAllSectionModels(string pierId, DwgLine sectionLine, IEnumerable<DwgModel3DElement> models)
		{
			RaiseShowOnWindowAllSectionModels(pierId, sectionLine, models, null, null);
		}
		public static void RaiseShowOnWindowAllSectionModels(string pierId, DwgLine sectionLine, IEnumerable<DwgModel3DElement> models, Surface projectSurface, Surface groundSurface)
		{
			// Copying enumerates the caller's sequence once, at raise time. Handlers get a
			// snapshot that later changes to the source cannot affect, and null models yields an
			// empty list.
			var list = models != null ? new List<DwgModel3DElement>(models) : new List<DwgModel3DElement>();
			var args = new ShowOnWindowAllSectionModelsEventArgs(pierId, sectionLine, list, projectSurface, groundSurface);
			ShowOnWindowAllSectionModels?.Invoke(null, args);
		}
		// New: show all section models for pier (COMPAT overload: same semantics as above)
		public static void RaiseShowOnWindowSectionModels(string pierId, DwgLine sectionLine, IEnumerable<DwgModel3DElement> models)
		{
			// Routes to ShowOnWindowAllSectionModels, so these calls reach the same subscribers as
			// RaiseShowOnWindowAllSectionModels.
			RaiseShowOnWindowAllSectionModels(pierId, sectionLine, models, null, null);
		}
		public static void RaiseShowOnWindowSectionModels(string pierId, DwgLine sectionLine, IEnumerable<DwgModel3DElement> models, Surface projectSurface, Surface groundSurface)
		{
			RaiseShowOnWindowAllSectionModels(pierId, sectionLine, models, projectSurface, groundSurface);
		}

		public static event EventHandler<HighlightSectionModelEventArgs> HighlightSectionModel;
		public static void RaiseHighlightSectionModel(string pierId, long modelId)
		{
			HighlightSectionModel?.Invoke(null, new HighlightSectionModelEventArgs(pierId, modelId));
		}

		public static event EventHandler<ClearHighlightSectionModelEventArgs> ClearHighlightSectionModel;
		public static void RaiseClearHighlightSectionModel(string pierId)
		{
			ClearHighlightSectionModel?.Invoke(null, new ClearHighlightSectionModelEventArgs(pierId));
		}

		public static event EventHandler<RefreshSectionByPierEventArgs> RefreshSectionByPier;
		/// <summary>
		/// Carries only the pier id. RaiseRefreshSectionByPierModel raises a separate event with a
		/// model id added, so subscribers must attach to each event they need.
		/// </summary>
		public static void RaiseRefreshSectionByPier(string pierId)
		{
			RefreshSectionByPier?.Invoke(null, new RefreshSectionByPierEventArgs(pierId));
		}

		public static event EventHandler<RefreshSectionByPierModelEventArgs> RefreshSectionByPierModel;
		public static void RaiseRefreshSectionByPierModel(string pierId, long modelId)
		{
			RefreshSectionByPierModel?.Invoke(null, new RefreshSectionByPierModelEventArgs(pierId, modelId));
		}

	}

	/// <summary>
	/// The event data classes below have private setters filled only in their constructors, so one
	/// handler cannot change the values a later handler sees. Contained arrays and lists remain
	/// mutable.
	/// </summary>
	public class SectionSelectionEventArgs : EventArgs
	{
		public string[] ModelIds { get; private set; }
		public SectionSelectionEventArgs(string[] ids) { ModelIds = ids ?? new string[] { }; }
	}

	public class ShowOnWindowAllSectionModelsEventArgs : EventArgs
	{
		public string PierId { get; private set; }
		public DwgLine SectionLine { get; private set; }
		public List<DwgModel3DElement> Models { get; private set; }
		public Surface ProjectSurface { get; private set; }
		public Surface GroundSurface { get; private set; }

		public ShowOnWindowAllSectionModelsEventArgs(
			string pierId,
			DwgLine sectionLine,
			List<DwgModel3DElement> models,
			Surface projectSurface,
			Surface groundSurface)
		{
			PierId = pierId;
			SectionLine = sectionLine;
			// Repeats the bus's null guard so that args built directly also never expose a null
			// Models list.
			Models = models ?? new List<DwgModel3DElement>();
			ProjectSurface = projectSurface;
			GroundSurface = groundSurface;
		}
	}

	public class ShowOnWindowSectionSelectedModelEventArgs : EventArgs
	{
		public string PierId { get; private set; }
		public DwgLine SectionLine { get; private set; }
		public DwgModel3DElement Model { get; private set; }
		public Surface ProjectSurface { get; private set; }
		public Surface GroundSurface { get; private set; }

		public ShowOnWindowSectionSelectedModelEventArgs(string pierId, DwgLine sectionLine, DwgModel3DElement model)
			: this(pierId, sectionLine, model, null, null)
		{
		}

		public ShowOnWindowSectionSelectedModelEventArgs(
			string pierId,
			DwgLine sectionLine,
			DwgModel3DElement model,
			Surface projectSurface,
			Surface groundSurface)
		{
			PierId = pierId;
			SectionLine = sectionLine;
			Model = model;
			ProjectSurface = projectSurface;
			GroundSurface = groundSurface;
		}
	}

	public class HighlightSectionModelEventArgs : EventArgs
	{
		public string PierId { get; private set; }
		public long ModelId { get; private set; }

		public HighlightSectionModelEventArgs(string pierId, long modelId)
		{
			PierId = pierId;
			ModelId = modelId;
		}
	}

	public class ClearHighlightSectionModelEventArgs : EventArgs
	{
		public string PierId { get; private set; }

		public ClearHighlightSectionModelEventArgs(string pierId)
		{
			PierId = pierId;
		}
	}

	public class RefreshSectionByPierEventArgs : EventArgs
	{
		public string PierId { get; private set; }

		public RefreshSectionByPierEventArgs(string pierId)
		{
			PierId = pierId;
		}
	}

	public class RefreshSectionByPierModelEventArgs : EventArgs
	{
		public string PierId { get; private set; }
		public long ModelId { get; private set; }

		public RefreshSectionByPierModelEventArgs(string pierId, long modelId)
		{
			PierId = pierId;
			ModelId = modelId;
		}
	}
}
