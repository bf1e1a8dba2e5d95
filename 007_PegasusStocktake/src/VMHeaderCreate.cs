/*
 * A view model for creating a new stocktake header. The constructor builds the lookup lists, picks
 * the preferred system and that system's default company, and reads the include options from
 * preferences. Changing SelectedSystem rebuilds the company list and picks a default company
 * again. DoAddItems checks the description and the Opera database, and reads stock items only when
 * the system/company pair has changed. It then opens the picker window, which shares
 * SOpera.StockItems, and creates the header through DoAccept if any item is GridSelect-marked;
 * otherwise it closes.
 */
using System;
using System.Collections.Generic;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System.Windows;

namespace Pegasus.Stocktake
{
	public class VMHeaderCreate : ViewModelBase
	{
		/// <summary>
		/// The system and company that SOpera.StockItems was last loaded for. While the pair is
		/// unchanged, DoAddItems skips the reload and the picker.
		/// </summary>
		private int lastFetchedSystem = -1;
		private string lastFetchedCompany = string.Empty;
		private string backingDescription = string.Empty;
		private int backingSelectedSystem = -1;
		/// <summary>
		/// A company key is the two-digit system number followed by the company code, so system 3
		/// with code "A" gives "03A". The code reads the character at index 2 as the company code.
		/// </summary>
		private string backingSelectedCompany = string.Empty;
		private string backingSelectedOperatives = "O";

		public VMHeaderCreate()
		{
			if (!IsInDesignMode)
			{

				SOpera.ResetItems();
				CommandExit = new RelayCommand(DoExit);
				CommandAddItems = new RelayCommand(DoAddItems);
				CommandAccept = new RelayCommand(DoAccept);
				Description = string.Empty;
				CSimpleLookup sl = new CSimpleLookup();

				sl.Reset();
				sl.Add("F", "1", "Full");
				sl.Add("P", "2", "Partial");
				TypesList = sl.GetLookup();

				sl.Reset();
				// Seven years, from the current year minus two to the current year plus four.
				for (int year = DateTime.Now.Year - 2; year < DateTime.Now.Year + 5; year++)
					sl.Add(string.Format("{0:0000}", year), string.Format("{0:0000}", year), string.Format("{0:0000}", year));
				YearsList = sl.GetLookup();

				sl.Reset();
				// Periods 1 to 23, with the middle argument zero-padded ("01").
				for (int period = 1; period < 24; period++)
					sl.Add(string.Format("{0}", period), string.Format("{0:00}", period), string.Format("{0}", period));
				PeriodsList = sl.GetLookup();

				sl.Reset();
				foreach (SOpera.OperaSystem sys in SOpera.Systems)
					sl.Add(string.Format("{0}", sys.SystemNumber), string.Format("{0:00}", sys.SystemNumber), sys.SystemName);
				SystemsList = sl.GetLookup();

				if (SOpera.Systems.Count > 0)
				{
					// The first system is the default unless one matches SGlobals.PreferSystem; if
					// several match, the last one wins. With no systems the value is -1 and the
					// company list stays empty.
					backingSelectedSystem = SOpera.Systems[0].SystemNumber;
					for (int x = 0; x < SOpera.Systems.Count; x++)
						if (SOpera.Systems[x].SystemNumber == SGlobals.PreferSystem)
							backingSelectedSystem = SOpera.Systems[x].SystemNumber;
				}
				else
					backingSelectedSystem = -1;
				RaisePropertyChanged("SystemsList");

				sl.Reset();
				foreach (SOpera.OperaCompany company in SOpera.Companies)
					if (company.SystemNumber == backingSelectedSystem)
						sl.Add(string.Format("{0:00}{1}", company.SystemNumber, company.CompanyCode), 
							string.Format("{0:00}{1}", company.SystemNumber, company.CompanyCode), company.DisplayName);
				CompaniesList = sl.GetLookup();
				RaisePropertyChanged("CompaniesList");

				sl.Reset();
				sl.Add("O", "1", "Optional");
				sl.Add("M", "2", "Mandatory");
				sl.Add("N", "2", "Not Allowed");
				OperativesList = sl.GetLookup();
				// An empty preference falls back to "O". Each include flag is true only when its
				// stored preference is exactly "1".
				backingSelectedOperatives = SPreferences.GetPreference("CreateStocktake", "AssignOperatives");
				if (backingSelectedOperatives == string.Empty)
					backingSelectedOperatives = "O";
				IncludeZeroQtyBatches = SPreferences.GetPreference("CreateStocktake", "ZeroQtyBatches") == "1";
				IncludeUnassignedBatches = SPreferences.GetPreference("CreateStocktake", "UnassignedBatches") == "1";
				IncludeUnassignedSerials = SPreferences.GetPreference("CreateStocktake", "UnassignedSerials") == "1";
				IncludeNegativeQtyItems = SPreferences.GetPreference("CreateStocktake", "NegativeQtyItems") == "1";

				RaisePropertyChanged("TypesList");
				RaisePropertyChanged("YearsList");
				RaisePropertyChanged("PeriodsList");
				// This must follow the system choice, because the default company depends on
				// backingSelectedSystem.
				SetDefaultCompany();
				RaisePropertyChanged("SelectedCompany");
				RaisePropertyChanged("OperativesList");
				RaisePropertyChanged("SystemVisibility");

			}
		}

		public List<SimpleLookup> TypesList { get; private set; }
		public List<SimpleLookup> YearsList { get; private set; }
		public List<SimpleLookup> PeriodsList { get; private set; }
		public List<SimpleLookup> SystemsList { get; private set; }
		public List<SimpleLookup> CompaniesList { get; private set; }
		public List<SimpleLookup> OperativesList { get; private set; }
		public string AssignOperativesText
		{ 
			get
			{
				if (!IsInDesignMode)
					return "_Assign "+SGlobals.Translate("Operatives")+":";
				else
					return "_Assign Operatives:";
			}
		}

		public bool IncludeZeroQtyBatches { get; set; }
		public bool IncludeUnassignedBatches { get; set; }
		public bool IncludeUnassignedSerials { get; set; }
		public bool IncludeNegativeQtyItems { get; set; }

		public RelayCommand CommandExit { get; private set; }
		public RelayCommand CommandAddItems { get; private set; }
		public RelayCommand CommandAccept { get; private set; }

		public object Description
		{
			get
			{
				return backingDescription;
			}
			set
			{
				backingDescription = value.ToString();
				RaisePropertyChanged("CanAddItems");
			}
		}

		public object SelectedSystem
		{
			get
			{
				return backingSelectedSystem;
			}
			set
			{
				// Null gives -1. The company list is rebuilt and the default chosen again, so the
				// selected company always belongs to the selected system, or is empty.
				backingSelectedSystem = int.Parse(value != null ? value.ToString() : "-1");
				CSimpleLookup sl = new CSimpleLookup();
				foreach (SOpera.OperaCompany company in SOpera.Companies)
					if (company.SystemNumber == backingSelectedSystem)
						sl.Add(string.Format("{0:00}{1}", company.SystemNumber, company.CompanyCode),
							string.Format("{0:00}{1}", company.SystemNumber, company.CompanyCode), company.DisplayName);
				CompaniesList = sl.GetLookup();
				RaisePropertyChanged("CompaniesList");
				SetDefaultCompany();
				RaisePropertyChanged("SelectedCompany");
				RaisePropertyChanged("CanAddItems");
			}
		}

		/// <summary>
		/// Takes the company flagged as default, otherwise the first company of the system,
		/// otherwise empty. Empty disables CanAddItems.
		/// </summary>
		private void SetDefaultCompany()
		{
			if (SOpera.Companies.Exists(x => x.SystemNumber == backingSelectedSystem && x.IsDefault))
			{
				SOpera.OperaCompany oc = SOpera.Companies.Find(x => x.SystemNumber == backingSelectedSystem && x.IsDefault);
				backingSelectedCompany = string.Format("{0:00}{1}", backingSelectedSystem, oc.CompanyCode);
			}
			else if (SOpera.Companies.Exists(x => x.SystemNumber == backingSelectedSystem))
			{
				SOpera.OperaCompany oc = SOpera.Companies.Find(x => x.SystemNumber == backingSelectedSystem);
				backingSelectedCompany = string.Format("{0:00}{1}", backingSelectedSystem, oc.CompanyCode);
			}
			else
				backingSelectedCompany = string.Empty;
		}

		public object SelectedCompany
		{
			get
			{
				return backingSelectedCompany;
			}
			set
			{
				backingSelectedCompany = value != null ? value.ToString() : string.Empty;
				RaisePropertyChanged("CanAddItems");
			}
		}
		public object SelectedOperatives
		{
			get 
			{ 
				return backingSelectedOperatives;
			}
			set 
			{
				backingSelectedOperatives = value.ToString(); 
			}
		}

		public object SystemVisibility
		{
			get
			{
				// The system picker shows when there is more than one system, or when the single
				// system's ValueKey is not "0"; it always shows in design mode. One system
				// numbered 0 hides it. SystemHeight mirrors this as "*" or "0".
				return (SystemsList != null && (SystemsList.Count > 1 || (SystemsList.Count > 0 && SystemsList[0].ValueKey != "0")) || IsInDesignMode) ? Visibility.Visible : Visibility.Hidden;
			}
		}
		public string SystemHeight
		{
			get
			{
				return (SystemsList != null && (SystemsList.Count > 1 || (SystemsList.Count > 0 && SystemsList[0].ValueKey != "0")) || IsInDesignMode) ? "*" : "0";
			}
		}

		public object CanAddItems
		{
			get { return backingSelectedCompany != string.Empty && backingDescription.Trim() != string.Empty; }
		}
		/// <summary>
		/// The company can change only while no stock item is selected in the shared list.
		/// </summary>
		public object CanChangeCompany
		{
			get { return !SOpera.StockItems.Exists(x => x.GridSelect); }
		}

		private void DoExit()
		{
			// A confirmation is asked only once items have been picked; a result of 0 from
			// MessageBoxYesNo closes the window.
			if (SOpera.StockItems.Exists(x => x.GridSelect))
			{
				if (SStandardDialogs.MessageBoxYesNo("Confirm cancel", "Are you sure you want to cancel\nthe creation of a new Stocktake?", SConstants.ePegMessageBoxDefault.Second) == 0)
					SUtilities.Broadcast(this, "This¬Close");
			}
			else
				SUtilities.Broadcast(this, "This¬Close");
		}

		private void DoAddItems()
		{
			if (DescriptionIsOK())
			{
				if (SOpera.TestOperaDatabase(backingSelectedSystem, backingSelectedCompany[2].ToString()))
				{
					// When the pair is unchanged, nothing is read again and only CanChangeCompany
					// is refreshed.
					if (backingSelectedCompany != lastFetchedCompany || backingSelectedSystem != lastFetchedSystem)
					{
						try
						{
							SOpera.ReadStockItems(backingSelectedSystem, backingSelectedCompany[2].ToString(), IncludeZeroQtyBatches, IncludeUnassignedBatches, IncludeUnassignedSerials, IncludeNegativeQtyItems);
							if (SOpera.StockItems.Count == 0)
								SStandardDialogs.MessageBoxOKOnly("Stocktake", "Cannot create a Stocktake as no items are available for selection within this company.");
							else
							{
								// The pair is remembered only when items were found, so an empty
								// company is read again on the next attempt.
								lastFetchedCompany = backingSelectedCompany;
								lastFetchedSystem = backingSelectedSystem;
								// The picker runs modally. When it returns, any GridSelect item
								// leads to header creation; otherwise DoExit closes with no
								// prompt, since nothing is selected.
								SUtilities.Broadcast(this, string.Format("This¬ShowWindowModal¬StockPickerChangeCompany¬{0}", backingSelectedCompany));
								if (SOpera.StockItems.Exists(x => x.GridSelect))
									DoAccept();
								else
									DoExit();
							}
						}
						catch (Exception e)
						{
							// Failures from the read, the picker or the header creation are logged
							// and reported here, and the window stays open.
							SUtilities.LogSilentException(e, "Unable to access Opera 3 data.");
							SStandardDialogs.MessageBoxOKOnly("Pegasus Stocktake", "Unable to access Opera 3 data.\n\nAnother user may have exclusive access to the Opera 3 Stock files.\n\nPlease try again later.");
						}
					}
					RaisePropertyChanged("CanChangeCompany");
				}
				else
					SStandardDialogs.MessageBoxOKOnly("Stocktake", "Opera company is not available or has not had\nUpdate Data Structures performed.");
			}
			else
				SStandardDialogs.MessageBoxOKOnly("Stocktake", "This description is already in use for this company.\n\nStocktake descriptions must be unique.");
		}

		private void DoAccept()
		{
			CHeader hdr = new CHeader()
			{
				AssignOperatives = backingSelectedOperatives,
				Description = backingDescription.Trim(),
				UseCategory = SOpera.CategoriesInUse
			};
			// Header creation uses the selected system and the company code at index 2, then
			// closes the window.
			SHeaders.CreateHeaderStocktake(hdr, backingSelectedSystem, backingSelectedCompany[2].ToString(), IncludeZeroQtyBatches, IncludeUnassignedBatches, IncludeUnassignedSerials);
			SUtilities.Broadcast(this, "This¬Close");
		}

		private bool DescriptionIsOK()
		{
			// The trimmed description must have 1 to 50 characters.
			bool DescIsOK = backingDescription.Trim() != string.Empty && backingDescription.Trim().Length <= 50;
			if (DescIsOK)
			{
				// Uniqueness is checked case-insensitively only among headers of the same company.
				// If SCompanies has no such company yet, any non-blank description of up to 50
				// characters passes.
				if (SCompanies.CompanyExists(SGlobals.OperaVariant, backingSelectedSystem, backingSelectedCompany[2].ToString()))
				{
					int compID = SCompanies.GetCompany(SGlobals.OperaVariant, backingSelectedSystem, backingSelectedCompany[2].ToString()).ID;
					DescIsOK = !(SHeaders.GetAllHeaders().Exists(x => x.Description.ToLower() == backingDescription.Trim().ToLower() && x.CompanyID == compID));
				}
			}
			return DescIsOK;
		}

	}
}
