/*
 * Drives the stocktake header list screen: on start it loads companies and headers, builds the
 * system and company filter lookups, and exposes commands whose handlers open other windows by
 * broadcasting "This¬..." messages through SUtilities. The chosen system narrows CompanyList, the
 * chosen company narrows HeaderList, and the chosen header ID is copied to SGlobals.ActiveHeader
 * and drives the Can* enable flags. After actions that can change headers, the list is filtered
 * again from SHeaders and property-change notifications are raised so bound controls update.
 * Selection state lives in three integer backing fields where -1 means "<all>" or "no header
 * selected".
 */
using System;
using System.Printing;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Forms;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;

namespace Pegasus.Stocktake
{
	/// <summary>
	/// The VM for the list of Headers
	/// </summary>
	public class VMHeaders : ViewModelBase
	{
		/// <summary>
		/// HeaderList is replaced with a new filtered list rather than edited in place, so each
		/// assignment is followed by RaisePropertyChanged("HeaderList").
		/// </summary>
		public List<CHeader>			HeaderList		{ get; private set; }
		public List<SimpleLookup>		SystemList		{ get; private set; }
		public List<SimpleLookup>		CompanyList		{ get; private set; }

		public RelayCommand CommandExit					{ get; private set; }
		public RelayCommand CommandViewStock			{ get; private set; }
		public RelayCommand CommandViewWorksheets		{ get; private set; }
		public RelayCommand CommandViewOptions          { get; private set; }
		public RelayCommand CommandCreate				{ get; private set; }
		public RelayCommand CommandClose				{ get; private set; }
		public RelayCommand CommandDelete				{ get; private set; }
		public RelayCommand CommandAbout				{ get; private set; }
		public RelayCommand	CommandAudit				{ get; private set; }
		public RelayCommand	CommandOptions				{ get; private set; }

		/// <summary>
		/// These collapse the system filter column when there is only one system: a width of "0"
		/// hides it, and "70"/"*" shows it.
		/// </summary>
		public object		SystemVisible				{ get; private set; }
		public string		SystemWidth1				{ get; private set; }
		public string		SystemWidth2				{ get; private set; }

		public string ButtonTextViewWorksheets
        {
			get
            {
				// At run time the caption goes through SGlobals.Translate; in design mode the
				// untranslated key is returned.
				if (!IsInDesignMode)
					return SGlobals.Translate("_Sheets");
				return "_Sheets";
            }
        }

		/// <summary>
		/// -1 matches the "&lt;all&gt;" lookup key for system and company, and means no header for
		/// the ID, which the Can* properties test against.
		/// </summary>
		private int			backingSelectedSystem		= -1;
		private int			backingSelectedCompany		= -1;
		private int			backingSelectedID			= -1;

		/// <summary>
		/// Construction for the List Header ViewModel
		/// Creates and sets up the DataModel for the Header Binding
		/// Creates each of the Commands for use by the buttons
		/// </summary>
		public VMHeaders()
		{
			// Set up the DataModel
			if (!IsInDesignMode)
			{

				#region Value commands
				CommandExit					= new RelayCommand(DoExit);
				CommandViewStock			= new RelayCommand(DoViewStock);
				CommandViewWorksheets		= new RelayCommand(DoViewWorksheets);
				CommandViewOptions          = new RelayCommand(DoViewOptions);
				CommandCreate				= new RelayCommand(DoCreate);
				CommandClose				= new RelayCommand(DoClose);
				CommandDelete				= new RelayCommand(DoDelete);
				CommandAbout				= new RelayCommand(DoAbout);
				CommandAudit				= new RelayCommand(DoAudit);
				CommandOptions				= new RelayCommand(DoOptions);
				#endregion

				// Companies are loaded before headers because RefreshFilters and the company
				// filter read SCompanies.
				SCompanies.LoadAllCompanies( SOpera.AllowedCompanies );
				SHeaders.LoadAllHeaders();
				HeaderList					= SHeaders.GetAllHeaders();

				// With no headers, SelectedID stays -1 and every header-dependent command reports
				// disabled.
				if (HeaderList.Count > 0)
					SelectedID				= HeaderList[0].ID;

				// RefreshFilters resets the filters through their setters, which filters
				// HeaderList again and reselects its first header.
				RefreshFilters();
			}
			else
            {
				SystemVisible				= Visibility.Visible;
				SystemWidth1				= "70";
				SystemWidth2				= "*";
            }
		}

		private void RefreshFilters()
        {
			CSimpleLookup	systems			= new CSimpleLookup();
			List<string>	sys				= SCompanies.GetAllSystems();

			// The "<all>" entry uses key "-1", which the setters parse back to the -1 sentinel.
			systems.Add("-1",string.Empty,"<all>");
			foreach (string i in sys)
			{
				// Each system string is split on '|'; the first part is both key and code, the
				// second the description.
				var bits	= i.Split(new[] { '|' });
				systems.Add( bits[0], bits[0], bits[1] );
			}
			SystemList						= systems.GetLookup();
			// Assigning through the setter rather than the field cascades: it rebuilds CompanyList
			// for the system and sets SelectedCompany to -1, which refilters HeaderList.
			SelectedSystem					= -1;
			RaisePropertyChanged("SystemList");			
			RaisePropertyChanged("SelectedSystem");

			// Reset clears the same builder so it can be reused for the company list.
			systems.Reset();

			List<CCompany> com				= SCompanies.GetAllCompanies();

			systems.Add("-1",string.Empty,"<all>");
			foreach (CCompany i in com)
			{
				// The company code is the system padded to two digits followed by the letter, so
				// system 3 with letter "A" shows as "03A".
				systems.Add( i.ID.ToString(), string.Format( "{0:00}{1}", i.CompanySystem, i.CompanyLetter ), i.CompanyName );
			}
			CompanyList						= systems.GetLookup();
			SelectedCompany					= -1;
			RaisePropertyChanged("CompanyList");			
			RaisePropertyChanged("SelectedCompany");

			// Only when several systems exist is the system filter shown.
			bool asys						= SCompanies.IsMultiSystem();

			SystemVisible					= asys ? Visibility.Visible : Visibility.Hidden;
			SystemWidth1					= asys ? "70" : "0";
			SystemWidth2					= asys ? "*" : "0";
			RaisePropertyChanged("SystemVisible");
			RaisePropertyChanged("SystemWidth1");
			RaisePropertyChanged("SystemWidth2");
		}

		public object SelectedSystem
		{
			get
			{
				return backingSelectedSystem;
			}

			set
			{
				// The value may arrive as a string key from a lookup or as an int; ToString
				// followed by int.Parse handles both, so "2" becomes 2, and null is treated as -1.
				backingSelectedSystem		= int.Parse( ( value ?? "-1" ).ToString() );

				List<CCompany> lcom			;

				// -1 lists every company; any other value keeps only companies whose CompanySystem
				// equals it.
				if ( backingSelectedSystem == -1 )
					lcom					= SCompanies.GetAllCompanies();
				else
					lcom					= SCompanies.GetAllCompanies().FindAll( x => x.CompanySystem == backingSelectedSystem );
				CSimpleLookup companies		= new CSimpleLookup();

				companies.Add("-1",string.Empty,"<all>");
				foreach (CCompany i in lcom)
					companies.Add( i.ID.ToString(), string.Format( "{0:00}{1}", i.CompanySystem, i.CompanyLetter ), i.CompanyName );

				CompanyList					= companies.GetLookup();
				RaisePropertyChanged("CompanyList");			

				// Resetting the company through its setter makes the header list follow the new
				// system filter.
				SelectedCompany				= -1;
				RaisePropertyChanged("SelectedCompany");			

				RaisePropertyChanged("CanView");
				RaisePropertyChanged("CanViewWorksheets");
				RaisePropertyChanged("CanClose");
				RaisePropertyChanged("CanDelete");
			}
		}

		public object SelectedCompany
		{
			get
			{
				return backingSelectedCompany;
			}

			set
			{
				backingSelectedCompany	= int.Parse( ( value ?? "-1" ).ToString() );

				// With company -1, a header is kept if its CompanyID appears as a key in the
				// current CompanyList, which applies the system filter; otherwise only that
				// company's headers are kept. For example, with keys "-1","5","7", a header for
				// company 9 is dropped.
				HeaderList				= SHeaders.GetAllHeaders().FindAll( x => ( CompanyList.Exists( y => y.ValueKey == string.Format( "{0}", x.CompanyID ) ) && backingSelectedCompany == -1 ) || x.CompanyID == backingSelectedCompany );
				RaisePropertyChanged("HeaderList");

				// The selection moves to the first remaining header, or -1 if none, and is
				// published to SGlobals.ActiveHeader here because the field is set directly.
				backingSelectedID		= -1;
				if (HeaderList.Count > 0)
					backingSelectedID	= HeaderList[0].ID;
				SGlobals.ActiveHeader	= backingSelectedID;
				RaisePropertyChanged("SelectedID");

				RaisePropertyChanged("CanView");
				RaisePropertyChanged("CanViewWorksheets");
				RaisePropertyChanged("CanClose");
				RaisePropertyChanged("CanDelete");
			}
		}

		public object SelectedID
		{
			get
			{
				return backingSelectedID;
			}

			set
			{
				// Parsing follows the same rules as the other setters; the chosen header is copied
				// to SGlobals.ActiveHeader after the enable flags are notified.
				backingSelectedID		= int.Parse( ( value ?? "-1" ).ToString() );

				RaisePropertyChanged("CanView");
				RaisePropertyChanged("CanViewWorksheets");
				RaisePropertyChanged("CanClose");
				RaisePropertyChanged("CanDelete");

				SGlobals.ActiveHeader	= backingSelectedID;
			}
		}

		#region Command buttons enable/disable

		public object CanView
		{
			get
			{
				return !(backingSelectedID == -1);
			}
		}

		public object CanViewWorksheets
		{
			get
			{
				// Each read queries SWorksheets, so the flag follows the current data whenever a
				// notification is raised.
				return (backingSelectedID != -1 && SWorksheets.HeaderHasWorksheets( backingSelectedID ));
			}
		}

		public object CanClose
		{
			get
			{
				// Close needs an incomplete header and a connection, while Delete needs a
				// completed header, so one header can never be both closable and deletable.
				return (backingSelectedID != -1 && !SHeaders.GetHeader( backingSelectedID ).Completed && SGlobals.IsConnected);
			}
		}

		public object CanDelete
		{
			get
			{
				return (backingSelectedID != -1 &&  SHeaders.GetHeader( backingSelectedID ).Completed);
			}
		}

		public object CanCreate
		{
			get
			{
				return (SGlobals.IsConnected);
			}
		}

		#endregion

		#region Commands

		/// <summary>
		/// Closes the Stocktake application
		/// </summary>
		private void DoExit()
		{
			// Broadcast messages are '¬'-separated fields: target, action, and for windows a
			// window name and an optional header ID.
			SUtilities.Broadcast(this,"This¬Close");
		}

		/// <summary>
		/// Loads the Summaries window for the specified Stocktake Header
		/// </summary>
		private void DoViewStock()
		{
			// The open flag is set before the window message and cleared after it, so it is true
			// only for an incomplete header.
			SGlobals.SetIsOpen(!SHeaders.GetHeader( backingSelectedID ).Completed);
			SUtilities.Broadcast(this,"This¬ShowWindowModal¬Summaries¬" + backingSelectedID.ToString());
			SGlobals.SetIsOpen(false);

			// The header may have changed while its window was open, so the list is filtered again
			// and CanDelete and CanViewWorksheets are re-notified.
			RefreshGridKeepSelection();
			RaisePropertyChanged("CanDelete");
			RaisePropertyChanged("CanViewWorksheets");
		}

		private void DoViewWorksheets()
		{
			SGlobals.SetIsOpen(!SHeaders.GetHeader( backingSelectedID ).Completed);
			SUtilities.Broadcast(this,"This¬ShowWindowModal¬Worksheets¬" + backingSelectedID.ToString());
			SGlobals.SetIsOpen(false);

			RefreshGridKeepSelection();
			RaisePropertyChanged("CanDelete");
			RaisePropertyChanged("CanViewWorksheets");
		}

		private void DoViewOptions()
		{
			SUtilities.Broadcast(this, "This¬ShowWindowModal¬Options");
		}

		/// <summary>
		/// Loads the Creation Options window and re-reads the Headers from the database
		/// </summary>
		/// <remarks>
		/// The list is then refreshed
		/// </remarks>
		private void DoCreate()
		{
			// With no companies enabled for stocktakes, the create window is not offered.
			if ( SOpera.Companies.Count == 0 )
			{
				SStandardDialogs.MessageBoxOKOnly( "Stocktake", "Unable to create a new Stocktake as you do not have access\nto any Companies that are enabled for Stocktakes." );
				return;
			}

			SUtilities.Broadcast(this,"This¬ShowWindowModal¬HeaderCreate");

			// Headers are reloaded because the create window may have added one; RefreshFilters
			// then resets both filters to "<all>".
			SHeaders.LoadAllHeaders();

			RefreshFilters();

			HeaderList					= SHeaders.GetAllHeaders().FindAll( x => ( CompanyList.Exists( y => y.ValueKey == string.Format( "{0}", x.CompanyID ) ) && backingSelectedCompany == -1 ) || x.CompanyID == backingSelectedCompany );
			RaisePropertyChanged("HeaderList");

			backingSelectedID			= -1;
			RaisePropertyChanged("SelectedID");

			RaisePropertyChanged("CanView");
			RaisePropertyChanged("CanClose");
			RaisePropertyChanged("CanDelete");
			RaisePropertyChanged("CanViewWorksheets");
		}

		/// <summary>
		/// Permanently closes the Stocktake
		/// </summary>
		private void DoClose()
		{
			// The selected ID is saved because RefreshFilters moves the selection to the first
			// header, and it is restored afterwards.
			int		idx					= backingSelectedID;
			bool	ok					= true; // true = we're going to close this header/false = don't close it

			CHeader header				= SHeaders.GetHeader( backingSelectedID );

			SSummaries.LoadSummariesForHeader( header.ID );
			// Unfinished summaries are items not yet written back.
			List<CSummary> sums			= SSummaries.GetSummaries().FindAll( x => x.Finished == false );
			
			// A result of 0 from the dialog is treated as confirmation to close.
			if ( sums.Count > 0 )
				ok						= SStandardDialogs.MessageBoxOKCancel("Pegasus Stocktake", "Not all items included in this Stocktake have been written back.\n\nAre you sure you want to close this Stocktake?", 1) == 0;

			if (ok)
			{
				if ( sums.Count > 0 )
				{
					// Re-release the Stock Locks

					if (SSummaries.ReleaseSummaries(sums, false))
					{
						header.Status		= "I";
					}
					else
					{
						SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", "Not all items included in this stocktake could be updated in Opera 3.\n\nStocktake cannot be closed.");
						ok				= false;
					}
				}
				else
				{
					header.Status			= "W";	// W = written back
				}
				sums						= null;

				// Completion and finish time are saved only when no step above set ok to false.
				if ( ok )
				{
					header.Completed		= true;
					header.Finished 		= DateTime.Now;

					SHeaders.UpdateHeader( header );

					RefreshFilters();
				}

				HeaderList					= SHeaders.GetAllHeaders().FindAll( x => ( CompanyList.Exists( y => y.ValueKey == string.Format( "{0}", x.CompanyID ) ) && backingSelectedCompany == -1 ) || x.CompanyID == backingSelectedCompany );
				RaisePropertyChanged("HeaderList");

				// RefreshFilters has reset the company filter to "<all>", so the closed header is
				// still in the list to reselect.
				backingSelectedID			= idx;
				RaisePropertyChanged("SelectedID");

				RaisePropertyChanged("CanView");
				RaisePropertyChanged("CanClose");
				RaisePropertyChanged("CanDelete");
			}
		}

		/// <summary>
		/// Permanently deletes the selected Header
		/// </summary>
		private void DoDelete()
		{
			if ( SStandardDialogs.MessageBoxOKCancel("Pegasus Stocktake", "The selected Stocktake will be permanently deleted.\n\nAre you sure you want to delete this Stocktake?", 1) == 0 )
			{
				// SelectedID returns a boxed int, hence the cast.
				SHeaders.DeleteHeader((int) SelectedID);

				SHeaders.LoadAllHeaders();

				RefreshFilters();

				HeaderList						= SHeaders.GetAllHeaders().FindAll( x => ( CompanyList.Exists( y => y.ValueKey == string.Format( "{0}", x.CompanyID ) ) && backingSelectedCompany == -1 ) || x.CompanyID == backingSelectedCompany );
				
				RaisePropertyChanged("HeaderList");

				backingSelectedID				= -1;
				RaisePropertyChanged("SelectedID");

				RaisePropertyChanged("CanView");
				RaisePropertyChanged("CanClose");
				RaisePropertyChanged("CanDelete");
			}
		}

		/// <summary>
		/// Display the About message box for the system version
		/// </summary>
		private void DoAbout()
		{
			string message					= string.Empty;
			SPegrel.Pegrel pegrel;

			// The version file name is appended straight to the ToolsPath registry value with no
			// separator added.
			pegrel							= SPegrel.GetPegrel(SUtilities.GetStocktakeRegistrySetting("ToolsPath") + "Pegrel.txt");
			message							= string.Format("Version:\t{0} ({1})\n\nBuilt:\t{2}\n\n{3}", pegrel.VerNo, pegrel.RelNo, pegrel.BTime, pegrel.RDesc);

			SStandardDialogs.MessageBoxOKOnly("About Pegasus Stocktake", message);

		}

		private void DoAudit()
		{
			SUtilities.Broadcast(this,"This¬ShowWindowModal¬AuditAll");
		}

		private void DoOptions()
		{
			SUtilities.Broadcast(this,"This¬ShowWindowModal¬Options");
			
			// Unlike DoViewOptions, this also filters the header list again after the Options
			// window.
			RefreshGridKeepSelection();
		}
			
		#endregion

		#region Private Utilities

		/// <summary>
		/// Headers are filtered again from the SHeaders cache without reloading, and the selected
		/// ID is put back without raising SelectedID or updating ActiveHeader.
		/// </summary>
		private void RefreshGridKeepSelection()
		{
			int idx					= backingSelectedID;
			HeaderList				= SHeaders.GetAllHeaders().FindAll( x => ( CompanyList.Exists( y => y.ValueKey == string.Format( "{0}", x.CompanyID ) ) && backingSelectedCompany == -1 ) || x.CompanyID == backingSelectedCompany );
			RaisePropertyChanged("HeaderList");
			backingSelectedID		= idx;
		}

		#endregion


	}
}
