/*
 * Keeps one shared instance of each of thirteen screen view models in static fields and hands it
 * out on request. Each view model follows the same pattern. A static property creates the view
 * model on its first read through a Create method. An instance property forwards to that static
 * property, so every locator object sees the same instance. A Clear method runs the view model's
 * Cleanup and then drops the reference, so the next read builds a fresh view model and no state
 * from the old one carries over.
 */
using Pegasus.Stocktake;

namespace Pegasus.Stocktake {
    public class ViewModelLocator {

        #region statics
        /// <summary>
        /// Each field stays null until its property is first read or its Create method is called.
        /// Its matching Clear method sets it back to null, and nothing else in this class assigns
        /// these fields.
        /// </summary>
        private static VMHeaders commonHeaders;
        private static VMSummaries commonSummaries;
        private static VMWorksheets commonWorksheets;
        private static VMDataEntry commonDataEntry;
        private static VMHeaderCreate commonHeaderCreate;
        private static VMStockPicker commonStockPicker;
        private static VMSheetCreate commonSheetCreate;
        private static VMResolve commonResolve;
        private static VMOptions commonOptions;
        private static VMBootstrap commonBootstrap;
        private static VMAudit commonAudit;
        private static VMDiscovery commonDiscovery;
        private static VMConflict commonConflict;
        #endregion

        public static void Cleanup() {
        }





        #region Headers


        /// <summary>
        /// The first read, while commonHeaders is null, calls CreateHeaders and returns the new
        /// VMHeaders. Later reads return that same object until ClearHeaders runs; the read after
        /// that builds a new one.
        /// </summary>
        public static VMHeaders HeadersStatic {
            get {
                if (commonHeaders == null) {
                    CreateHeaders();
                }
                return commonHeaders;
            }
        }
        /// <summary>
        /// Wraps the static property for instance access, so code holding any ViewModelLocator
        /// object, however many exist, gets the one shared VMHeaders rather than its own copy.
        /// </summary>
        public VMHeaders Headers => ViewModelLocator.HeadersStatic;

        /// <summary>
        /// Cleanup runs before the field is nulled so the old view model can release what it holds.
        /// The view model must already exist, because calling this while the field is null makes
        /// the Cleanup call throw NullReferenceException.
        /// </summary>
        public static void ClearHeaders() {
            commonHeaders.Cleanup();
            commonHeaders = null;
        }

        /// <summary>
        /// The null check makes repeated calls harmless: a second call keeps the existing view
        /// model and its state instead of replacing it.
        /// </summary>
        public static void CreateHeaders() {
            if (commonHeaders == null) {
                commonHeaders = new VMHeaders();
            }
        }
        #endregion Headers

        #region Summaries

        /// <summary>
        /// Uses the same lazy pattern as HeadersStatic: built on the first read, reused after that,
        /// and rebuilt only after ClearSummaries.
        /// </summary>
        public static VMSummaries SummariesStatic {
            get {
                if (commonSummaries == null) {
                    CreateSummaries();
                }
                return commonSummaries;
            }
        }
        public VMSummaries Summaries => ViewModelLocator.SummariesStatic;

        /// <summary>
        /// Like every Clear method here, this needs the view model to exist first, since Cleanup is
        /// called on the field without a null check.
        /// </summary>
        public static void ClearSummaries() {
            commonSummaries.Cleanup();
            commonSummaries = null;
        }

        public static void CreateSummaries() {
            if (commonSummaries == null) {
                commonSummaries = new VMSummaries();
            }
        }
        #endregion Summaries

        #region Worksheets

        /// <summary>
        /// Reads before any ClearWorksheets all return one VMWorksheets instance, so changes made
        /// through one caller are seen by every other.
        /// </summary>
        public static VMWorksheets WorksheetsStatic {
            get {
                if (commonWorksheets == null) {
                    CreateWorksheets();
                }
                return commonWorksheets;
            }
        }
        public VMWorksheets Worksheets => ViewModelLocator.WorksheetsStatic;

        public static void ClearWorksheets() {
            commonWorksheets.Cleanup();
            commonWorksheets = null;
        }

        /// <summary>
        /// Calling this ahead of the first read builds the view model early; the getter then finds
        /// the field set and returns it unchanged.
        /// </summary>
        public static void CreateWorksheets() {
            if (commonWorksheets == null) {
                commonWorksheets = new VMWorksheets();
            }
        }
        #endregion Worksheets


        #region DataEntry

        /// <summary>
        /// The lazy getter means VMDataEntry's constructor runs on first access, not when the
        /// locator is built.
        /// </summary>
        public static VMDataEntry DataEntryStatic {
            get {
                if (commonDataEntry == null) {
                    CreateDataEntry();
                }
                return commonDataEntry;
            }
        }
        public VMDataEntry DataEntry => ViewModelLocator.DataEntryStatic;

        /// <summary>
        /// The order matters: Cleanup runs on the live instance, and only then is the reference
        /// dropped so the next read constructs a new one.
        /// </summary>
        public static void ClearDataEntry() {
            commonDataEntry.Cleanup();
            commonDataEntry = null;
        }

        public static void CreateDataEntry() {
            if (commonDataEntry == null) {
                commonDataEntry = new VMDataEntry();
            }
        }
        #endregion DataEntry

        #region HeaderCreate

        /// <summary>
        /// Created on demand by CreateHeaderCreate; the same object is returned until
        /// ClearHeaderCreate resets the field.
        /// </summary>
        public static VMHeaderCreate HeaderCreateStatic {
            get {
                if (commonHeaderCreate == null) {
                    CreateHeaderCreate();
                }
                return commonHeaderCreate;
            }
        }
        public VMHeaderCreate HeaderCreate => ViewModelLocator.HeaderCreateStatic;

        public static void ClearHeaderCreate() {
            commonHeaderCreate.Cleanup();
            commonHeaderCreate = null;
        }

        public static void CreateHeaderCreate() {
            if (commonHeaderCreate == null) {
                commonHeaderCreate = new VMHeaderCreate();
            }
        }
        #endregion HeaderCreate

        #region StockPicker

        /// <summary>
        /// Follows the shared pattern; the StockPicker instance property returns this same object.
        /// </summary>
        public static VMStockPicker StockPickerStatic {
            get {
                if (commonStockPicker == null) {
                    CreateStockPicker();
                }
                return commonStockPicker;
            }
        }
        public VMStockPicker StockPicker => ViewModelLocator.StockPickerStatic;

        public static void ClearStockPicker() {
            commonStockPicker.Cleanup();
            commonStockPicker = null;
        }

        public static void CreateStockPicker() {
            if (commonStockPicker == null) {
                commonStockPicker = new VMStockPicker();
            }
        }
        #endregion StockPicker

        #region SheetCreate

        /// <summary>
        /// Both this property and the SheetCreate instance property lead to one static field, so
        /// they always agree.
        /// </summary>
        public static VMSheetCreate SheetCreateStatic {
            get {
                if (commonSheetCreate == null) {
                    CreateSheetCreate();
                }
                return commonSheetCreate;
            }
        }
        public VMSheetCreate SheetCreate => ViewModelLocator.SheetCreateStatic;

        public static void ClearSheetCreate() {
            commonSheetCreate.Cleanup();
            commonSheetCreate = null;
        }

        public static void CreateSheetCreate() {
            if (commonSheetCreate == null) {
                commonSheetCreate = new VMSheetCreate();
            }
        }
        #endregion SheetCreate

        #region Resolve

        /// <summary>
        /// The first read builds the VMResolve and keeps it, and later reads reuse it until
        /// ClearResolve.
        /// </summary>
        public static VMResolve ResolveStatic {
            get {
                if (commonResolve == null) {
                    CreateResolve();
                }
                return commonResolve;
            }
        }
        public VMResolve Resolve => ViewModelLocator.ResolveStatic;

        public static void ClearResolve() {
            commonResolve.Cleanup();
            commonResolve = null;
        }

        public static void CreateResolve() {
            if (commonResolve == null) {
                commonResolve = new VMResolve();
            }
        }
        #endregion Resolve

        #region Options

        /// <summary>
        /// VMOptions is created once and shared until ClearOptions resets it.
        /// </summary>
        public static VMOptions OptionsStatic {
            get {
                if (commonOptions == null) {
                    CreateOptions();
                }
                return commonOptions;
            }
        }
        public VMOptions Options => ViewModelLocator.OptionsStatic;

        public static void ClearOptions() {
            commonOptions.Cleanup();
            commonOptions = null;
        }

        public static void CreateOptions() {
            if (commonOptions == null) {
                commonOptions = new VMOptions();
            }
        }
        #endregion Options

        #region Bootstrap

        /// <summary>
        /// Lazily builds the VMBootstrap, so its construction happens on the first read of
        /// Bootstrap or BootstrapStatic.
        /// </summary>
        public static VMBootstrap BootstrapStatic {
            get {
                if (commonBootstrap == null) {
                    CreateBootstrap();
                }
                return commonBootstrap;
            }
        }
        public VMBootstrap Bootstrap => ViewModelLocator.BootstrapStatic;

        public static void ClearBootstrap() {
            commonBootstrap.Cleanup();
            commonBootstrap = null;
        }

        public static void CreateBootstrap() {
            if (commonBootstrap == null) {
                commonBootstrap = new VMBootstrap();
            }
        }
        #endregion Bootstrap

        #region Audit

        /// <summary>
        /// Returns the shared VMAudit, creating it through CreateAudit when the field is null.
        /// </summary>
        public static VMAudit AuditStatic {
            get {
                if (commonAudit == null) {
                    CreateAudit();
                }
                return commonAudit;
            }
        }
        public VMAudit Audit => ViewModelLocator.AuditStatic;

        public static void ClearAudit() {
            commonAudit.Cleanup();
            commonAudit = null;
        }

        public static void CreateAudit() {
            if (commonAudit == null) {
                commonAudit = new VMAudit();
            }
        }
        #endregion Audit

        #region Discovery

        /// <summary>
        /// Follows the same create-on-first-read rule; ClearDiscovery is the only way to get a
        /// fresh instance.
        /// </summary>
        public static VMDiscovery DiscoveryStatic {
            get {
                if (commonDiscovery == null) {
                    CreateDiscovery();
                }
                return commonDiscovery;
            }
        }
        public VMDiscovery Discovery => ViewModelLocator.DiscoveryStatic;

        public static void ClearDiscovery() {
            commonDiscovery.Cleanup();
            commonDiscovery = null;
        }

        public static void CreateDiscovery() {
            if (commonDiscovery == null) {
                commonDiscovery = new VMDiscovery();
            }
        }
        #endregion Discovery

        #region Conflict

        /// <summary>
        /// Returns the shared VMConflict, creating it through CreateConflict when the field is
        /// null.
        /// </summary>
        public static VMConflict ConflictStatic {
            get {
                if (commonConflict == null) {
                    CreateConflict();
                }
                return commonConflict;
            }
        }
        public VMConflict Conflict => ViewModelLocator.ConflictStatic;

        /// <summary>
        /// Calling this twice in a row throws on the second call, because the first call has
        /// already set the field to null.
        /// </summary>
        public static void ClearConflict() {
            commonConflict.Cleanup();
            commonConflict = null;
        }

        /// <summary>
        /// The guard keeps an existing VMConflict rather than replacing it, matching every other
        /// Create method here.
        /// </summary>
        public static void CreateConflict() {
            if (commonConflict == null) {
                commonConflict = new VMConflict();
            }
        }
        #endregion Conflict
    }
}
