/*
 * Captures workspace state when constructed and restores it through Load. The state is screen
 * bounds, adapters, windows, formulae, sound events and any spread instruments. Load first sorts
 * the saved windows by how much of their area that was on a saved screen falls on no current
 * screen. It passes those three groups to the window manager, then restores adapters, formulae,
 * sounds and spreads in that order. Spread data is gathered only when the SpreadBandit assembly is
 * loaded.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security;
using System.Windows.Forms;
using System.Drawing;

using BRINENOR.GK3.Forms;
using BRINENOR.CALRAREN;
using static BRINENOR.CALRAREN.Core;
using BRINENOR.SpreadBandit;

namespace BRINENOR.GK3 {
	/// <summary>
	/// IsReference = true makes the serializer write a shared object once and restore it as one
	/// instance.
	/// </summary>
	[SuppressUnmanagedCodeSecurity, DataContract(IsReference = true)]
	sealed class WorkspaceData {
		[DataMember] string Version;
		[DataMember] Tuple<string, Rectangle>[] Screens;
		[DataMember] AdapterWorkspaceItem[] Adapters;
		/// <summary>
		/// Stored as object and cast through the SpreadData property; null when no spreads were
		/// found or SpreadBandit was not loaded.
		/// </summary>
		[DataMember] object _spreadData;
		[DataMember] WorkspaceForm.WItem[] Windows;
		[DataMember] Dictionary<string, string> Formulae;
		[DataMember] SoundManagerWorkspaceData SoundEvents;

		public WorkspaceData () {
			// This local shadows the Screens field and is copied into it below.
			Tuple<string, Rectangle>[] Screens = GetScreens ();
			var spreadData = default( WorkspaceSpreadData );
			if ( AppDomain.CurrentDomain.GetAssemblies().Any(x => x.GetType("BRINENOR.SpreadBandit.SpreadInstrument") != null) ) {
				spreadData = WorkspaceSpreadData.Create();
			}

			Version				= Assembly.GetExecutingAssembly ().GetName ().Version.ToString ();
			this.Screens		= Screens;
			this.Adapters		= Core.AdapterManager.ToWorkspace();
			this.Windows		= Program.WindowManager.ToWorkspace();
			this.Formulae		= Program.FormulaManager.ToWorkspace();
			this.SoundEvents	= Program.SoundManager.ToWorkspace();
			this.SpreadData		= spreadData;
		}

		/// <summary>
		/// A window's lost area is the part that was on a saved screen but is on no current screen.
		/// </summary>
		void ComputeCoverage (out IList<WorkspaceForm.WItem> unaffectedWindows, out IList<WorkspaceForm.WItem> partiallyAffectedWindows, out IList<WorkspaceForm.WItem> heavilyAffectedWindows) {
			unaffectedWindows			= new List<WorkspaceForm.WItem>();
			partiallyAffectedWindows	= new List<WorkspaceForm.WItem>();
			heavilyAffectedWindows		= new List<WorkspaceForm.WItem>();

			foreach ( WorkspaceForm.WItem window in Windows ) {
				Rectangle bounds = window.Bounds;
				// Ends as the window minus every saved screen, the part already off-screen when
				// saved.
				Region problemArea = new Region(bounds);
				try {
					// Ends as the window minus every current screen.
					Region windowArea = new Region(bounds);
					try {
						foreach ( Tuple<string, Rectangle> screen in Screens ) {
							problemArea.Exclude(screen.Item2);
						}

						foreach ( Screen screen in Screen.AllScreens ) {
							windowArea.Exclude(screen.Bounds);
						}

						// Removing the already off-screen part leaves only the area lost since
						// saving.
						windowArea.Exclude(problemArea);

						// Compute affected area
						float excludedArea = AreaOf(windowArea);
						if ( excludedArea == 0f ) {
							unaffectedWindows.Add(window);
							continue;
						}

						// Example: a 200x100 window has area 20000; 12000 lost gives 0.6, heavily
						// affected; 10000 lost gives exactly 0.5, which is only partially
						// affected.
						float windowArea2 = bounds.Height * bounds.Width;
						float ratio = excludedArea/windowArea2;
						if ( ratio > 0.5f ) {
							heavilyAffectedWindows.Add(window);
						} else {
							partiallyAffectedWindows.Add(window);
						}
					} finally {
						if ( windowArea != null ) {
							windowArea.Dispose();
						}
					}
				} finally {
					if ( problemArea != null ) {
						problemArea.Dispose();
					}
				}
			}
		}

		/// <summary>
		/// Scan rectangles do not overlap, so summing them gives the region's area; the identity
		/// matrix leaves coordinates unchanged.
		/// </summary>
		static float AreaOf (Region region) {
			using ( var matrix = new System.Drawing.Drawing2D.Matrix() ) {
				RectangleF[] scans = region.GetRegionScans(matrix);
				return scans.Sum(rectF => rectF.Height * rectF.Width);
			}
		}

		static Tuple<string, Rectangle>[] GetScreens () {
			Screen[] screens = Screen.AllScreens;
			// Names are left null; ComputeCoverage uses only the bounds.
			return screens.Select(x => Tuple.Create((string)null, x.Bounds)).ToArray();
		}

		[Serializable]
		class WorkspaceSpreadData {

			public readonly SpreadInstrument[] Spreads;
			/// <summary>
			/// Keeps only SpreadInstrument entries from the instrument view and returns null when
			/// there are none, so no empty spread data is stored.
			/// </summary>
			public static WorkspaceSpreadData Create () {
				List<IInstrument> instruments = null;
				Program.Instruments.Consume(
					view => instruments = view.Cast<IInstrument>().ToList()
				);

				var spreadsArr = instruments.OfType<SpreadInstrument>().ToArray();
				return spreadsArr.Length == 0
						? null
						: new WorkspaceSpreadData(spreadsArr);
			}

			public void Load () {
				Core.InstrumentSet.AddInstruments(Spreads);
			}

			WorkspaceSpreadData (SpreadInstrument[] spreads) {
				// Create never passes an empty array, so this holds for every instance it builds.
				if ( spreads == null || spreads.Length == 0 ) {
					throw new ArgumentException("spreads may not be null or empty", nameof(spreads));
				}

				this.Spreads = spreads;
			}
		}

		WorkspaceSpreadData SpreadData {
			get => (WorkspaceSpreadData) _spreadData;
			set => _spreadData = value;
		}

		public void Load () {
			ComputeCoverage(out IList<WorkspaceForm.WItem> unaffectedWindows,
							out IList<WorkspaceForm.WItem> partiallyAffectedWindows,
							out IList<WorkspaceForm.WItem> heavilyAffectedWindows);

			Program.WindowManager	.FromWorkspace(unaffectedWindows, partiallyAffectedWindows, heavilyAffectedWindows);
			Core.AdapterManager		.FromWorkspace(Adapters);
			Program.FormulaManager	.FromWorkspace(Formulae);
			Program.SoundManager	.FromWorkspace(SoundEvents);
			// Skipped when no spread data was saved.
			SpreadData?				.Load();
		}
	}
}
