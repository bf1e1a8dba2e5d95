/*
 * Keeps the dashboard configuration as XML collections under an application's App_Data folder and
 * serves reads and edits of them. Initialise loads every collection through Utilities.Load; the
 * public methods then change the in-memory collections and write the affected ones back with Save
 * or SaveAll. Most item queries resolve an item, then its data source through DataSourceId, then
 * parse that source's SQL select with SQLStatement. Chart editing goes through a separate App_Edit
 * folder, and ChartEditStart must run before ChartEditEnd. Import has two steps: LoadImportItems
 * swaps the imported set into DashboardItems, and ImportItems merges it into the live set held
 * aside in CurrentDashboardItems.
 */
namespace Pegasus.DashboardsInterface
  {
  using System;
  using System.Collections;
  using System.Collections.Generic;
  using System.IO;
  using System.Linq;
  using System.Text;


  /// <summary>
  /// Holds the loaded collections as public fields and keeps shared working state in private
  /// fields: the field reader, the read cursor, the held-aside item set and the edit time. An
  /// instance is not usable until Initialise has run, either directly or through the three-argument
  /// constructor.
  /// </summary>
  public class DashboardsInterface
    {
    public Application Application;
    public DashboardItems DashboardItems;
    public Dashboards Dashboards;
    public DataSources DataSources;
    public Defaults Defaults;
    public UserAccessGroups UserAccessGroups;
    public UserAdminGroups UserAdminGroups;

    private const string AppData = "App_Data";
    private const string AppEdit = "App_Edit";
    /// <summary>
    /// Loaded and saved with the other collections, but only Upgrade changes it.
    /// </summary>
    private AdminSettings AdminSettings;
    /// <summary>
    /// Cursor that ReadDashboardItems keeps between calls so it can return items one at a time.
    /// </summary>
    private int CurrentDashboardItem;
    /// <summary>
    /// Holds the live item set while LoadImportItems has an import file in DashboardItems;
    /// ImportItems merges into it and puts it back.
    /// </summary>
    private DashboardItems CurrentDashboardItems;
    /// <summary>
    /// Shared field reader: each ReadFields call replaces its field list, so Field and Type return
    /// results for whichever SQL was read last by any method.
    /// </summary>
    private DataDetails DataDetails;
    private string DataPath;
    private string EditPath;
    private DateTime EditTime;
    /// <summary>
    /// Seeded from the clock's ticks when the instance is created and incremented by NewId; with a
    /// seed of 500 the ids issued are "500", "501" and so on, so ids from one instance never
    /// repeat.
    /// </summary>
    private long LastTicks = DateTime.Now.Ticks;
    private SqlTest SqlTest;

    private string DashboardItemAliases (string Id)
      {
      SQLStatement SQLStatement = new SQLStatement(GetDashboardItemSqlSelect(Id));
      return SQLStatement.Aliases().AsString();
      }

    /// <summary>
    /// Maps a column to its alias by position: the lowercased column is found in Columns(true), and
    /// the alias at the same index is returned. If the column is third in the select list, the
    /// third alias is returned; if the column is not found or there are fewer aliases than that,
    /// the input comes back unchanged.
    /// </summary>
    private string DashboardItemAliasFromColumn (string Id, string Column)
      {
      SQLStatement SQLStatement = new SQLStatement(GetDashboardItemSqlSelect(Id));
      int Index = SQLStatement.Columns(true).IndexOf(Column.ToLower());

      if (Index >= 0 && Index < SQLStatement.Aliases().Count)
        return SQLStatement.Aliases()[Index].ToString();

      return Column;
      }

    /// <summary>
    /// Reverse of DashboardItemAliasFromColumn: finds the lowercased alias in Aliases(true) and
    /// returns the column at the same index, or returns the alias itself when there is no match.
    /// </summary>
    private string DashboardItemColumnFromAlias (string Id, string Alias)
      {
      SQLStatement SQLStatement = new SQLStatement(GetDashboardItemSqlSelect(Id));
      int Index = SQLStatement.Aliases(true).IndexOf(Alias.ToLower());

      if (Index >= 0 && Index < SQLStatement.Columns().Count)
        return SQLStatement.Columns()[Index].ToString();

      return Alias;
      }

    private string DashboardItemColumns (string Id)
      {
      SQLStatement SQLStatement = new SQLStatement(GetDashboardItemSqlSelect(Id));
      return SQLStatement.Columns().AsString();
      }

    private string DashboardItemColumnsFromAliases (string Id, string Aliases)
      {
      StringBuilder SB = new StringBuilder(string.Empty);
      string Alias;
      int Index = 0;

      while ((Alias = Aliases.ExtractDetail(',', Index++)) != string.Empty)
        SB.Append((Index > 1 ? "\u0001" : String.Empty) + DashboardItemColumnFromAlias(Id, Alias));

      return SB.ToString();
      }

    /// <summary>
    /// A null item gives a null data source instead of a lookup, so callers only need to check the
    /// result.
    /// </summary>
    private DataSource DashboardItemDataSource (DashboardItem DashboardItem)
      {
      return (DashboardItem != null) ? DataSources.Find(DashboardItem.DataSourceId) : null;
      }

    private DataSource DashboardItemDataSource (string Id)
      {
      return DashboardItemDataSource(FindDashboardItem(Id));
      }

    private DashboardItem FindDashboardItem (string Id)
      {
      return DashboardItems.Find(Id);
      }

    private string NewId ()
      {
      return (LastTicks++).ToString();
      }

    private void UpdateDashboardItemChartDetails (string Id, string SQL)
      {
      UpdateDashboardItemChartDetails(Id, SQL, string.Empty, string.Empty);
      }

    /// <summary>
    /// Reads the fields and types of SQL into DataDetails, then hands off to the updater for the
    /// item's chart type. If the item is missing, nothing is read. Chart types outside the four
    /// cases leave the item unchanged.
    /// </summary>
    private void UpdateDashboardItemChartDetails (string Id, string SQL, string Fields, string Types)
      {
      DashboardItem DashboardItem = FindDashboardItem(Id);

      if (DashboardItem != null)
        {
        DataDetails.ReadFields(SQL, Fields, Types);

        switch (ChartTypes.Type(DashboardItem.Type))
          {
          case ChartTypes.ChartType.Grid:
            UpdateDashboardItemChartDetailsGrid(DashboardItem);
            break;

          case ChartTypes.ChartType.MultiSeries:
            UpdateDashboardItemChartDetailsMultiSeries(DashboardItem);
            break;

          case ChartTypes.ChartType.SingleSeries:
            UpdateDashboardItemChartDetailsSingleSeries(DashboardItem);
            break;

          case ChartTypes.ChartType.SingleValue:
            UpdateDashboardItemChartDetailsSingleValue(DashboardItem);
            break;
          }
        }
      }

    /// <summary>
    /// Reuses the existing grid columns by position, adds a new GridItem with a fresh id for each
    /// extra field, and removes the surplus columns. With 3 columns and 5 fields, columns 0–2 are
    /// overwritten and 3–4 are added. With 5 columns and 3 fields, columns 3–4 are removed. Reused
    /// columns keep their ids.
    /// </summary>
    private void UpdateDashboardItemChartDetailsGrid (DashboardItem DashboardItem)
      {
      int Index = 0;
      string FieldName;

      // The field list ends at the first index where DataDetails.Field returns an empty string.
      while ((FieldName = DataDetails.Field(Index)) != string.Empty)
        {
        if (Index < DashboardItem.Grid.Count)
          {
          DashboardItem.Grid[Index].Label = FieldName.GridTitle();
          DashboardItem.Grid[Index].FieldName = FieldName;
          DashboardItem.Grid[Index].FieldType = DataDetails.Type(Index).DashboardsDataType();
          }

        else
          {
          GridItem GridItem = new GridItem (
            NewId(),
            FieldName.GridTitle(),
            FieldName,
            DataDetails.Type(Index).DashboardsDataType());

          DashboardItem.Grid.Add(GridItem);
          }

        Index++;
        }

      if (Index < DashboardItem.Grid.Count)
        DashboardItem.Grid.RemoveRange(Index, DashboardItem.Grid.Count - Index);
      }

    /// <summary>
    /// The first field becomes the category. Each later field whose type maps to "number" becomes a
    /// data set built from that field name and its position, and other fields are skipped. The
    /// existing data sets are cleared first, so every refresh issues new ids.
    /// </summary>
    private void UpdateDashboardItemChartDetailsMultiSeries (DashboardItem DashboardItem)
      {
      DashboardItem.Chart.CategoryField = DataDetails.Field(0);
      DashboardItem.Chart.DataSets.Clear();

      for (int Index = 1;  Index < DataDetails.Fields().Count;  Index++)
        {
        if (DataDetails.Type(Index).DashboardsDataType() == "number")
          DashboardItem.Chart.DataSets.Add(new DataSet(NewId(), DataDetails.Field(Index), DataDetails.Field(Index), Index));
        }
      }

    /// <summary>
    /// Uses the first field as the category and the second field as the value; any further fields
    /// are ignored.
    /// </summary>
    private void UpdateDashboardItemChartDetailsSingleSeries (DashboardItem DashboardItem)
      {
      DashboardItem.Chart.CategoryField = DataDetails.Field(0);
      DashboardItem.Chart.YValueField = DataDetails.Field(1);
      }

    /// <summary>
    /// A single-value chart shows only the last field read.
    /// </summary>
    private void UpdateDashboardItemChartDetailsSingleValue (DashboardItem DashboardItem)
      {
      DashboardItem.Chart.YValueField = DataDetails.LastField();
      }

    /// <summary>
    /// Leaves every field null; Initialise must be called before any other member is used.
    /// </summary>
    public DashboardsInterface ()
      {
      }

    public DashboardsInterface (string AppPath, string Database, string Server)
      {
      Initialise(AppPath, Database, Server);
      }

    /// <summary>
    /// Loads the collections first, then stores the trimmed database and server names in the static
    /// Globals, where every instance shares them.
    /// </summary>
    public void Initialise (string AppPath, string Database, string Server)
      {
      Load(AppPath);

      Globals.Database = Database.Trim();
      Globals.Server = Server.Trim();
      DataDetails = new DataDetails();
      SqlTest = new SqlTest(Database);
      }

    /// <summary>
    /// Each collection is loaded by its type from the same DataPath folder; the App_Edit path is
    /// only built here, and ChartEditStart creates the folder.
    /// </summary>
    private void Load (string AppPath)
      {
      DataPath = Path.Combine(AppPath, AppData);
      EditPath = Path.Combine(AppPath, AppEdit);

      AdminSettings = (AdminSettings)Utilities.Load(typeof(AdminSettings), DataPath);
      Application = (Application)Utilities.Load(typeof(Application), DataPath);
      DashboardItems = (DashboardItems)Utilities.Load(typeof(DashboardItems), DataPath);
      Dashboards = (Dashboards)Utilities.Load(typeof(Dashboards), DataPath);
      Defaults = (Defaults)Utilities.Load(typeof(Defaults), DataPath);
      DataSources = (DataSources)Utilities.Load(typeof(DataSources), DataPath);
      UserAccessGroups = (UserAccessGroups)Utilities.Load(typeof(UserAccessGroups), DataPath);
      UserAdminGroups = (UserAdminGroups)Utilities.Load(typeof(UserAdminGroups), DataPath);
      }

    private void Save (Object Object)
      {
      Utilities.Save (Object, DataPath);
      }

    /// <summary>
    /// Writes all eight collections, so a call that changes one collection also rewrites the others
    /// from memory.
    /// </summary>
    private void SaveAll ()
      {
      Save(AdminSettings);
      Save(Application);
      Save(DashboardItems);
      Save(Dashboards);
      Save(DataSources);
      Save(Defaults);
      Save(UserAccessGroups);
      Save(UserAdminGroups);
      }

    /// <summary>
    /// Copies the edited item back only if the editor rewrote DashboardItems.xml since
    /// ChartEditStart recorded its time. Derivation and ServerSideFilters are taken from the live
    /// item because the working copy had its filters removed before it was written.
    /// </summary>
    [STAThread]  public void ChartEditEnd (string Id)
      {
      // If the write times are equal, the editor did not save, and the live item and App_Data are
      // left as they were.
      if (File.GetLastWriteTime(Path.Combine(EditPath, "DashboardItems.xml")) != EditTime)
        {
        DashboardItems FromItems = (DashboardItems)Utilities.Load(typeof(DashboardItems), EditPath);
        DashboardItem Item = DashboardItems.Find(Id);

        string Derivation = Item.Derivation;
        ServerSideFilters Filters = Item.ServerSideFilters;

        // The entry at index 0 of the edit folder's items is taken as the edited item.
        Item = FromItems[0];
        Item.Derivation = Derivation;
        Item.ServerSideFilters = Filters;

        DashboardItems.ReplaceDashboardItem(Id, Item);
        Save(DashboardItems);
        }
      }

    /// <summary>
    /// A trailing "^" on the Id turns on private-data viewing and is removed before lookup. If the
    /// item or its data source is missing, the method returns before anything is written, and
    /// EditTime keeps its earlier value.
    /// </summary>
    [STAThread]  public void ChartEditStart (string Id)
      {
      bool ViewPrivateData = Id.EndsWith("^");
      Id = Id.Replace("^", "");

      DashboardItem DashboardItem = DashboardItems.Find(Id);
      DataSource DataSource = DashboardItemDataSource(Id);

      if (DashboardItem == null || DataSource == null)
        return;

      Directory.CreateDirectory(EditPath);
      File.Copy(Path.Combine(DataPath, "Application.xml"), Path.Combine(EditPath, "Application.xml"), true);

      // The filters are detached only while the item is copied, so the copy in the edit folder has
      // none; the live item gets them back straight away.
      ServerSideFilters ServerSideFilters = DashboardItem.ServerSideFilters;
      DashboardItem.ServerSideFilters = null;
      DashboardItems.Copy(Id, EditPath);
      DashboardItem.ServerSideFilters = ServerSideFilters;

      File.Copy(Path.Combine(DataPath, "Dashboards.xml"), Path.Combine(EditPath, "Dashboards.xml"), true);

      // The data connectors are read fresh from App_Data on each call and copied to the edit
      // folder; no field keeps them.
      DataConnectors DataConnections = (DataConnectors)Utilities.Load(typeof(DataConnectors), DataPath);
      DataConnections.Copy(EditPath);
      // Rewrites the select only for the edit-folder copy. "@USERID)" becomes "'')". "@VIEWPRIV)"
      // becomes "'')" when private data may be viewed and "'Y')" otherwise. After DataSources is
      // saved to App_Edit, the original text is restored, so the live SQL is unchanged.
      string SqlSelect = DataSource.ADO.SqlSelect;
      DataSource.ADO.SqlSelect = DataSource.ADO.SqlSelect.Replace("@USERID)", "'')")
                                                         .Replace("@VIEWPRIV)", (ViewPrivateData ? "''" : "'Y'") + ")");
      Utilities.Save(DataSources, EditPath);
      DataSource.ADO.SqlSelect = SqlSelect;

      File.Copy(Path.Combine(DataPath, "Filters.xml"), Path.Combine(EditPath, "Filters.xml"), true);

      // Must run last, after DashboardItems.xml is written, so ChartEditEnd can detect an editor
      // save by comparing write times.
      EditTime = File.GetLastWriteTime(Path.Combine(EditPath, "DashboardItems.xml"));
      }

    /// <summary>
    /// Builds a standalone file: each known Id is cloned with an uppercased Id, its resolved group
    /// and a clone of its data source embedded. ImportItems later takes these apart again. Ids that
    /// are not found are skipped. The local DashboardItems hides the field, so the live set is
    /// reached through this.
    /// </summary>
    [STAThread]  public void ExportItems (string Ids, string File)
      {
      DashboardItems DashboardItems = new DashboardItems();

      foreach (string Id in Ids.AsArrayList())
        {
        if (this.DashboardItems.Find(Id) != null)
          {
          DashboardItem Item = this.DashboardItems.Find(Id).CloneItem();

          Item.Id = Id.ToUpper();
          Item.Group = GetDashboardItemGroup(Id);
          Item.DataSource = DashboardItemDataSource(Id).CloneItem();

          DashboardItems.Add(Item);
          }
        }

      Utilities.Save(DashboardItems, File, true);
      }

    /// <summary>
    /// Keeps the live set in CurrentDashboardItems and tries to load the file as DashboardItems,
    /// then as CustomItems, ignoring any exception. On success it returns an empty string and
    /// leaves the imported set in DashboardItems for ImportItems. If loading fails, or any imported
    /// Id or Title already exists, it returns a message and restores the live set. Checking stops
    /// at the first clash.
    /// </summary>
    [STAThread]  public string LoadImportItems (string File)
      {
      string Problem = string.Empty;

      CurrentDashboardItems = DashboardItems;
      DashboardItems = null;
      try
        {
        DashboardItems = (DashboardItems)Utilities.Load(typeof(DashboardItems), File, true);
        }

      catch
        {
        try
          {
          DashboardItems = (DashboardItems)Utilities.Load(typeof(CustomItems), File, true);
          }

        catch 
          {
          }
        }

      if (DashboardItems == null)
        Problem = string.Format("The file {0} could not be found or loaded as a valid import file", File);

      else
        {
        foreach (DashboardItem Item in DashboardItems)
          {
          if (CurrentDashboardItems.Find(Item.Id) != null)
            {
            Problem = string.Format("A chart with the Id '{0}' already exists", Item.Id.Trim());
            break;
            }

          if (CurrentDashboardItems.FindTitle(Item.Title) != null)
            {
            Problem = string.Format("A chart with the Title '{0}' already exists", Item.Title.Trim());
            break;
            }
          }
        }

      if (Problem != String.Empty)
        DashboardItems = CurrentDashboardItems;

      return Problem;
      }

    /// <summary>
    /// Must follow a successful LoadImportItems, since it reads the imported set from
    /// DashboardItems and merges into CurrentDashboardItems. Ids that are not in the imported set
    /// are ignored.
    /// </summary>
    [STAThread]  public void ImportItems (string Ids)
      {
      foreach (string Id in Ids.AsArrayList())
        {
        DashboardItem Item = FindDashboardItem(Id);

        if (Item != null)
          {
          // The details are built and the data source and group are registered before they are
          // removed from the item; stripping them first would lose them.
          DashboardItemDetails DashboardDetails = new DashboardItemDetails(Item);

          Dashboards.AddDashboardItem(DashboardDetails.Details());
          DataSources.Add(Item.DataSource);
          UserAccessGroups.AddDashboardItem(Id, Item.Group);
          
          Item.DataSource = null;
          Item.Group = null;
          // Lowercasing the Id means DashboardItemIsPublished reports the item as unpublished
          // unless its Id starts with '6'.
          Item.Id = Item.Id.ToLower();

          // Imported items go in at the front of the live set, in the order of Ids, so each one
          // lands ahead of the one before it.
          CurrentDashboardItems.Insert(0, Item);
          }
        }

      DashboardItems = CurrentDashboardItems;
      SaveAll();
      }

    /// <summary>
    /// Dashboards and UserAccessGroups each parse the same details string; only these two
    /// collections are saved.
    /// </summary>
    [STAThread]  public void AddDashboard (string Details)
      {
      Dashboards.AddDashboard(Details);
      UserAccessGroups.AddDashboard(Details);

      Save(Dashboards);
      Save(UserAccessGroups);
      }

    [STAThread]  public string GetDashboardDetails (string Id)
      {
      DashboardDetails DashboardDetails = new DashboardDetails(Dashboards.Find(Id));
      return DashboardDetails.Details();
      }

    [STAThread]  public string GetDashboardId (string Title)
      {
      Dashboard Item = Dashboards.FindTitle(Title);
      return (Item != null) ? Item.Id : string.Empty;
      }

    /// <summary>
    /// Returns one more than the highest dashboard Id below 10000; Ids of 10000 or more count as 0.
    /// With Ids 3, 7 and 12000 the result is "8", and with no dashboards it is "0". Every Id must
    /// parse as a long.
    /// </summary>
    [STAThread]  public string GetDashboardNextId ()
      {
      long Id = 0;

      foreach (Dashboard Item in Dashboards)
        Id = Math.Max(long.Parse(Item.Id) < 10000 ? long.Parse(Item.Id) + 1 : 0, Id);

      return (Id++).ToString();
      }

    [STAThread]  public string GetDashboardTitle (string Id)
      {
      Dashboard Item = Dashboards.Find(Id);
      return (Item != null) ? Item.Title : string.Empty;
      }

    /// <summary>
    /// Reads by position; an index at or beyond Count passes null to DashboardDetails instead of
    /// failing.
    /// </summary>
    [STAThread]  public string ReadDashboardDetails (int Dashboard)
      {
      DashboardDetails DashboardDetails = new DashboardDetails(Dashboard < Dashboards.Count ? Dashboards[Dashboard] : null);
      return DashboardDetails.Details();
      }

    [STAThread]  public void RemoveDashboard (string Id)
      {
      Dashboards.RemoveDashboard(Id);
      UserAccessGroups.RemoveDashboard(Id);

      Save(Dashboards);
      Save(UserAccessGroups);
      }

    [STAThread]  public void UpdateDashboard (string Details)
      {
      Dashboards.UpdateDashboard(Details);
      UserAccessGroups.UpdateDashboard(Details);

      Save(Dashboards);
      Save(UserAccessGroups);
      }

    /// <summary>
    /// The new item's group is taken from the item it derives from. The data source is registered
    /// after the item, under the id that DashboardItems.DataSourceId gives for the same details.
    /// </summary>
    [STAThread]  public void AddDashboardItem (string Details)
      {
      DashboardItemDetails DashboardItemDetails = new DashboardItemDetails(Details);

      DashboardItems.AddDashboardItem(Details, GetDashboardItemGroup(DashboardItemDetails.Derivation));
      DataSources.AddDashboardItem(Details, DashboardItems.DataSourceId(Details));
      Dashboards.AddDashboardItem(Details);
      UserAccessGroups.AddDashboardItem(DashboardItemDetails.Id, GetDashboardItemGroup(DashboardItemDetails.Derivation));

      SaveAll();
      }

    [STAThread]  public bool DashboardItemExists (string Id)
      {
      return DashboardItems.Find(Id) != null;
      }

    [STAThread]  public bool DashboardItemIsCustom (string Id)
      {
      return Id.IsCustomId();
      }

    /// <summary>
    /// True only for an existing item whose Derivation is not a custom id.
    /// </summary>
    [STAThread]  public bool DashboardItemIsDerived (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);
      return (DashboardItem != null && !DashboardItem.Derivation.IsCustomId());
      }

    /// <summary>
    /// An item counts as a drilldown when it has link-in details, meaning another item drills into
    /// it.
    /// </summary>
    [STAThread]  public bool DashboardItemIsDrilldown (string Id)
      {
      LinkInDetails Details = new LinkInDetails(DashboardItems.Find(Id));
      return (!string.IsNullOrEmpty(Details.Details()));
      }

    [STAThread]  public bool DashboardItemIsNew (string Id)
      {
      return Id.IsNewId();
      }

    [STAThread]  public bool DashboardItemIsPublishable (string Id)
      {
      return DashboardItemIsUsable(Id) && !DashboardItemIsDrilldown(Id);
      }

    /// <summary>
    /// Published means the stored Id starts with an uppercase letter or with '6': "Abc" and "6bc"
    /// count, "abc" and "7bc" do not.
    /// </summary>
    [STAThread]  public bool DashboardItemIsPublished (string Id)
      {
      DashboardItem DashboardItem = FindDashboardItem(Id);
      return (DashboardItem != null) && (char.IsUpper(DashboardItem.Id[0]) || (DashboardItem.Id[0] == '6'));
      }

    [STAThread]  public bool DashboardItemIsSqlEdited (string Id)
      {
      DataSource DataSource = DashboardItemDataSource(Id);
      return (DataSource != null) ? DataSource.ADO.IsEdited : false;
      }

    [STAThread]  public bool DashboardItemIsStandard (string Id)
      {
      return Id.IsStandardId();
      }

    [STAThread]  public bool DashboardItemIsUsable (string Id)
      {
      return GetDashboardItemSqlSelect(Id) != string.Empty;
      }

    /// <summary>
    /// Both Ids are compared uppercased and trimmed, matching the uppercase form that
    /// GetDashboardItemLinkUserId returns. An item may not drill into itself. It may use a target
    /// that no item links to yet, or one that it already links to itself.
    /// </summary>
    [STAThread]  public bool DashboardItemMayUseDrilldown (string Id, string DrilldownId)
      {
      Id = Id.ToUpper().Trim();
      DrilldownId = DrilldownId.ToUpper().Trim();

      if (Id.ToUpper() == DrilldownId.ToUpper())
        return false;

      string LinkUserId = GetDashboardItemLinkUserId(DrilldownId);
      return string.IsNullOrEmpty(LinkUserId) || (LinkUserId == Id);
      }

    [STAThread]  public bool DashboardItemUsesTable (string Id, string Table)
      {
      bool UsesTable = false;
      DataSource DataSource = DashboardItemDataSource(Id);

      if (DataSource != null)
        {
        SQLStatement SQLStatement = new SQLStatement(DataSource.ADO.SqlSelect);
        UsesTable = SQLStatement.UsesTable(Table);
        }

      return UsesTable;
      }

    /// <summary>
    /// Returns 0 when no other item has this exact title, 1 when the clashing item has a standard
    /// id, and 2 otherwise. An item with the same Id is skipped, so saving an item under its own
    /// title is not a clash.
    /// </summary>
    [STAThread]  public int DashboardTitleExists (string Id, string Title)
      {
      Title = Title.Trim();
      Id = Id.Trim().Trim().ToLower();

      foreach (DashboardItem DashboardItem in DashboardItems)
        {
        if ((DashboardItem.Title == Title) && (DashboardItem.Id.Trim().ToLower() != Id))
          return DashboardItem.Id.IsStandardId() ? 1 : 2;
        }

      return 0;
      }

    [STAThread]  public string GetDashboardItemChoices (string Id, string Field)
      {
      return DataDetails.Choices(Field, GetDashboardItemSqlSelect(Id)).AsString();
      }

    [STAThread]  public string GetDashboardItemDerivation (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);
      return (DashboardItem != null) ? DashboardItem.Derivation : String.Empty;
      }

    [STAThread]  public string GetDashboardItemDescription (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);
      return (DashboardItem != null) ? DashboardItem.Description : String.Empty;
      }

    /// <summary>
    /// Replaces the DataDetails field list. With CharacterFieldsOnly set, only fields of type "C"
    /// are kept. Each name is passed through Proper.
    /// </summary>
    [STAThread]  public string GetDashboardItemFields (string Id, bool CharacterFieldsOnly)
      {
      DataDetails.ReadFields(GetDashboardItemSqlSelect(Id));
      ArrayList Fields = new ArrayList();

      for (int Index = 0;  Index < DataDetails.Fields().Count;  Index++)
        {
        if ((DataDetails.Type(Index) == "C") || !CharacterFieldsOnly)
          Fields.Add(DataDetails.Field(Index).Proper());
        }

      return Fields.AsString();
      }

    [STAThread]  public int GetDashboardItemGridCount (string Id)
      {
      return DashboardItems.Find(Id).Grid.Count;
      }

    /// <summary>
    /// Column is 1-based: Column 1 reads Grid[0].
    /// </summary>
    [STAThread]  public string GetDashboardItemGridLabel (string Id, int Column)
      {
      return DashboardItems.Find(Id).Grid[Column - 1].Label;
      }

    /// <summary>
    /// Uses the item's own Group first, then its access-group entry. An entry of "#" means the
    /// group is inherited from the item that links to this one, found recursively. If drilldown D
    /// has no group and the entry "#", and item A with group "S" links to D, the result is "S". A
    /// missing item gives an empty string.
    /// </summary>
    [STAThread]  public string GetDashboardItemGroup (string Id)
      {
      string Group = "";
      DashboardItem DashboardItem = DashboardItems.Find(Id);

      if (DashboardItem != null)
        {
        Group = DashboardItem.Group;

        if (string.IsNullOrEmpty(Group))
          {
          Group = UserAccessGroups.DashboardItemGroup(Id);

          if (Group == "#")
            {
            string LinkUserId;
            if ((LinkUserId = GetDashboardItemLinkUserId(Id)) != string.Empty)
              Group = GetDashboardItemGroup(LinkUserId);
            }
          }
        }

      return Group;
      }

    /// <summary>
    /// Returns the clause prefixed with "Having ", or an empty string when there is no data source
    /// or no having clause.
    /// </summary>
    [STAThread]  public string GetDashboardItemHavingClause (string Id)
      {
      string HavingClause = string.Empty;
      DataSource DataSource = DashboardItemDataSource(Id);

      if (DataSource != null)
        {
        SQLStatement SQLStatement = new SQLStatement(DataSource.ADO.SqlSelect);
        HavingClause = SQLStatement.HavingClause();
        }
      
      return (!String.IsNullOrEmpty(HavingClause) ? "Having " + HavingClause : "");
      }

    [STAThread]  public string GetDashboardItemId (string Title)
      {
      DashboardItem DashboardItem = DashboardItems.FindTitle(Title);
      return (DashboardItem != null) ? DashboardItem.Id : string.Empty;
      }

    [STAThread]  public string GetDashboardItemLinkInList (string Id)
      {
      LinkInDetails Details = new LinkInDetails(DashboardItems.Find(Id));
      for (int Index = 0;  Index < Details.Count;  Index++)
        Details[Index] = DashboardItemAliasFromColumn(Id, Details[Index]).Proper();
      return Details.Details();
      }

    /// <summary>
    /// Scans every item's link list and compares each entry with the trimmed Id, ignoring case.
    /// Returns the Id of a linking item, uppercased, or an empty string if nothing links to Id.
    /// </summary>
    [STAThread]  public string GetDashboardItemLinkUserId (string Id)
      {
      string LinkUserId = string.Empty;

      foreach (DashboardItem DashboardItem in DashboardItems)
        {
        foreach (string LinkInId in DashboardItem.LinkItemIds())
          {
          if (string.Compare(Id.Trim(), LinkInId, true) == 0)
            {
            LinkUserId = DashboardItem.Id;
            break;
            }
          if (LinkUserId != string.Empty)
            break;
          }
        }

      return LinkUserId.ToUpper();
      }

    /// <summary>
    /// The module is the name of the item's group; "Invoicing" is reported as "S.O.P." when
    /// AllowedGroups contains "O".
    /// </summary>
    [STAThread]  public string GetDashboardItemModule (string Id, string AllowedGroups)
      {
      string Module = string.Empty;
      DashboardItem DashboardItem = DashboardItems.Find(Id);

      if (DashboardItem != null)
        {
        Module = GetGroupName(GetDashboardItemGroup(DashboardItem.Id));
        if ((Module == "Invoicing") && AllowedGroups.Contains("O"))
          Module = "S.O.P.";
        }

      return Module;
      }

    /// <summary>
    /// A missing data source or a null RepManInfo gives an empty string; otherwise the line feeds
    /// are normalised.
    /// </summary>
    [STAThread]  public string GetDashboardItemRepManInfo (string Id)
      {
      DataSource DataSource = DashboardItemDataSource(Id);
      return (DataSource != null) && (DataSource.RepManInfo != null) ? DataSource.RepManInfo.NormaliseLineFeeds() : string.Empty;
      }

    /// <summary>
    /// Returns an empty string for an unknown item or a missing data source; DashboardItemIsUsable
    /// and the alias helpers rely on this.
    /// </summary>
    [STAThread]  public string GetDashboardItemSqlSelect (string Id)
      {
      DataSource DataSource = DashboardItemDataSource(Id);
      return (DataSource != null) ? DataSource.ADO.SqlSelect : String.Empty;
      }

    /// <summary>
    /// Items with a new id show "Chart" wherever their title says "Item".
    /// </summary>
    [STAThread]  public string GetDashboardItemTitle (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);

      if (DashboardItem != null)
        return DashboardItem.Id.IsNewId() ? DashboardItem.Title.Replace("Item", "Chart") : DashboardItem.Title;

      return string.Empty;
      }

    [STAThread]  public string GetDashboardItemTrueId (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);
      return (DashboardItem != null) ? DashboardItem.Id : string.Empty;
      }

    /// <summary>
    /// Returns the chart-type enum value plus one. A missing item passes an empty type to
    /// ChartTypes.Type.
    /// </summary>
    [STAThread]  public int GetDashboardItemType (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);
      return (int)ChartTypes.Type(DashboardItem == null ? "" : DashboardItem.Type) + 1;
      }

    [STAThread]  public string GetDashboardItemTypeDescription (string Id)
      {
      DashboardItem DashboardItem = DashboardItems.Find(Id);
      return ChartTypes.Description(DashboardItem == null ? "" : DashboardItem.Type);
      }

    [STAThread]  public string GetGroupName (string Group)
      {
      UserAccessGroup UserGroup = UserAccessGroups.Find(Group);
      return (UserGroup != null) ? UserGroup.Name : string.Empty;
      }

    /// <summary>
    /// Steps through items across calls: Start resets the cursor, and each call returns the next
    /// matching Id uppercased, or an empty string at the end. Items with Id "#" are skipped.
    /// AllowedGroups is a substring test, so "SO" admits groups "S" and "O", and an empty group
    /// always matches. An empty AllowedGroups admits every group.
    /// </summary>
    [STAThread]  public string ReadDashboardItems (bool Start, string AllowedGroups, bool Publishable)
      {
      DashboardItem DashboardItem = null;

      CurrentDashboardItem = Start ? 0 : CurrentDashboardItem;

      while ((DashboardItems != null) && (CurrentDashboardItem < DashboardItems.Count))
        {
        DashboardItem = DashboardItems[CurrentDashboardItem++];

        if ((DashboardItem.Id != "#") &&
            ((AllowedGroups == string.Empty) || AllowedGroups.Contains(GetDashboardItemGroup(DashboardItem.Id))) && 
            (!Publishable || DashboardItemIsPublishable(DashboardItem.Id)))
          break;

        DashboardItem = null;
        }

      return DashboardItem != null ? DashboardItem.Id.ToUpper() : string.Empty;
      }

    /// <summary>
    /// Removes the Id from all four collections that refer to items, then saves them all.
    /// </summary>
    [STAThread]  public void RemoveDashboardItem (string Id)
      {
      DashboardItems.RemoveDashboardItem(Id);
      Dashboards.RemoveDashboardItem(Id);
      UserAccessGroups.RemoveDashboardItem(Id);
      DataSources.RemoveDashboardItem(Id);

      SaveAll();
      }

    [STAThread]  public void UpdateDashboardItem (string Details)
      {
      DashboardItems.UpdateDashboardItem(Details);

      SaveAll();
      }

    /// <summary>
    /// The chart layout is rebuilt only when the source had no SQL yet or ForceChartUpdate is set.
    /// This check runs before SqlSelect is overwritten, so it sees the old SQL.
    /// </summary>
    [STAThread]  public void UpdateDashboardItemDataDetails (string Id, string SqlSelect, string SqlFields, string SqlTypes, string RepManInfo, string Group, bool ForceChartUpdate, bool IsEdited)
      {
      DataSource DataSource = DashboardItemDataSource(Id);

      if (DataSource != null)
        {
        if (string.IsNullOrEmpty(DataSource.ADO.SqlSelect) || ForceChartUpdate)
          UpdateDashboardItemChartDetails(Id, SqlSelect, SqlFields, SqlTypes);

        // The new SQL is stored before the field list is rebuilt, because
        // DashboardItemColumnFromAlias and DashboardItemUsesTable read the stored select.
        DataSource.ADO.SqlSelect = new SQLStatement(SqlSelect).PreparedForChartUse();
        DataSource.ADO.IsEdited = IsEdited;
        DataSource.RepManInfo = RepManInfo;

        if (DataSource.Fields == null)
          DataSource.Fields = new List<Field>();
        DataSource.Fields.Clear();
        foreach (string Field in DataDetails.Fields())
          DataSource.Fields.Add(new Field(Field.GridTitle(), DashboardItemColumnFromAlias(Id, Field)));

        // A requested group of "N" becomes "R" when the new SQL uses table nacnt.
        if ((Group == "N") && DashboardItemUsesTable(Id, "nacnt"))
          Group = "R";

        // "#" leaves the group unchanged. Otherwise the item and the access groups are updated
        // only when the group really changes.
        if ((Group != "#") && (GetDashboardItemGroup(Id) != Group))
          {
          FindDashboardItem(Id).Group = Group;
          UserAccessGroups.UpdateDashboardItem(Id, Group);
          }

        SaveAll();
        }
      }

    /// <summary>
    /// Link-out details are ';'-separated entries. Each entry keeps its part before '['. For
    /// entries whose second comma field is "item", the target's link-in aliases are appended in
    /// brackets, so "a,item,X" becomes "a,item,X[...]". The result has the format that
    /// UpdateDashboardItemDrilldowns accepts.
    /// </summary>
    [STAThread]  public string GetDashboardItemDrilldowns (string Id)
      {
      DashboardItem DashboardItem;

      if ((DashboardItem = FindDashboardItem(Id)) == null)
        return string.Empty;

      StringBuilder SBOut = new StringBuilder(string.Empty);
      LinkOutDetails LinkOutDetails = new LinkOutDetails(DashboardItem);
      string Details = LinkOutDetails.Details();
      int Index = 0;
      string Detail;

      while ((Detail = Details.ExtractDetail(';', Index++)) != string.Empty)
        {
        SBOut.Append((Index > 1 ? ";" : "") + Detail.ExtractDetail('[', 0));

        if (Detail.ExtractDetail(',', 1) == "item")
          SBOut.Append('[' + GetDashboardItemLinkInList(Detail.ExtractDetail(',', 2)) + ']');
        }

      return SBOut.ToString();
      }

    /// <summary>
    /// Replays the stored link-outs first and the new list second. Stored entries carry no
    /// bracketed list, so their targets' link-ins are reset before the new list sets them again.
    /// The item's own link-outs are replaced last. Only Dashboards and DashboardItems are saved.
    /// </summary>
    [STAThread]  public void UpdateDashboardItemDrilldowns (string Id, string Drilldowns)
      {
      DashboardItem DashboardItem;

      if ((DashboardItem = FindDashboardItem(Id)) == null)
        return;

      LinkOutDetails LinkOutDetails = new LinkOutDetails(DashboardItem);
      LinkOutDetails.Details();

      UpdateDashboardItemLinksIn(LinkOutDetails.Details());
      UpdateDashboardItemLinksIn(Drilldowns);
      UpdateDashboardItemLinksOut(DashboardItem, Drilldowns);

      Save(Dashboards);
      Save(DashboardItems);
      }

    [STAThread]  public string GetDashboardItemDrilldownTitle (string Id)
      {
      return GetDashboardItemTitle(Id).Trim() + (DashboardItemIsCustom(Id) ? " [Custom]" : DashboardItemIsDrilldown(Id) ? " [Drilldown]" : string.Empty);
      }

    private void UpdateDashboardItemLinksIn (string Drilldowns)
      {
      string Drilldown;
      int Index = 0;
      
      while ((Drilldown = Drilldowns.ExtractDetail(';', Index++)) != string.Empty)
          UpdateDashboardItemLinkIn(Drilldown);
      }

    /// <summary>
    /// Acts only on "item" entries that point to an existing custom-id item. The bracketed aliases
    /// become columns and are stored as the target's link-in. An empty link-in puts the target back
    /// on the dashboards; a non-empty one takes it off.
    /// </summary>
    private void UpdateDashboardItemLinkIn (string Drilldown)
      {
      if (Drilldown.ExtractDetail(',', 1) == "item")
        {
        string Id = Drilldown.ExtractDetail('[', 0).ExtractDetail(',', 2);
        DashboardItem DashboardItem = DashboardItems.Find(Id);

        if (DashboardItem != null)
          {
          if (Id.IsCustomId())
            {
            string Details = DashboardItemColumnsFromAliases (Id, Drilldown.ExtractDetail('[', 1).ExtractDetail(']', 0));

            LinkInDetails LinkInDetails = new LinkInDetails(Details);
            DashboardItem.Update(LinkInDetails);

            if (LinkInDetails.Details() == string.Empty)
              {
              DashboardItemDetails DashboardDetails = new DashboardItemDetails(DashboardItem);
              Dashboards.AddDashboardItem(DashboardDetails.Details());
              }

            else
              Dashboards.RemoveDashboardItem(Id);
            }
          }
        }
      }

    /// <summary>
    /// Stores only each entry's part before '[', joined by ';', as the item's link-outs.
    /// </summary>
    private void UpdateDashboardItemLinksOut (DashboardItem DashboardItem, string Drilldowns)
      {
      StringBuilder SBOut = new StringBuilder(string.Empty);
      string Drilldown;
      int Index = 0;

      while ((Drilldown = Drilldowns.ExtractDetail(';', Index++)) != string.Empty)
        SBOut.Append((Index > 1 ? ";" : "") + Drilldown.ExtractDetail('[', 0));

      LinkOutDetails LinkOutDetails = new LinkOutDetails(SBOut.ToString());
      DashboardItem.Update(LinkOutDetails);
      }

    /// <summary>
    /// Joins one type code per field read from the SQL; two character fields give "CC". DataDetails
    /// is left holding these fields.
    /// </summary>
    [STAThread]  public string GetSqlTypes (string SQL)
      {
      StringBuilder Types = new StringBuilder (String.Empty);
      DataDetails.ReadFields(SQL);
      int Index = 0;
      string Type;

      while ((Type = DataDetails.Type(Index++)) != string.Empty)
        Types.Append (Type);

      return Types.ToString();
      }

    /// <summary>
    /// Runs the statement through SqlTest and returns its Error text.
    /// </summary>
    [STAThread] public string TestSQL (string SQL)
      {
      SqlTest.Test (SQL);
      return SqlTest.Error;
      }

    /// <summary>
    /// Replaces Application and Defaults with new instances, creates UserAdminGroups if it is
    /// missing, and removes the "#" item (which itself saves everything). It then gives every
    /// standard item an Id starting with '6', which DashboardItemIsPublished treats as published.
    /// </summary>
    public void Upgrade()
      {
      AdminSettings[0].AllowAnonAccess = "false";
      AdminSettings[0].AnonAccessFailRedirect = "../dblogin.aspx";

      Application = new Application(true);

      if (UserAdminGroups == null)
        UserAdminGroups = new UserAdminGroups(true);

      RemoveDashboardItem("#");
      foreach (DashboardItem DashboardItem in DashboardItems)
        if (DashboardItem.IsStandard())
          DashboardItem.Id = "6" + DashboardItem.Id.Substring(1);

      Defaults = new Defaults();

      SaveAll();
      }

    /// <summary>
    /// True if any condition holds. Evaluation short-circuits, so a null Application is caught
    /// before its Parameters are read.
    /// </summary>
    public bool UpgradeRequired()
      {
      return Application == null ||
             Application.Parameters.ParamList.Count < 2 ||
             UserAdminGroups == null ||
             FindDashboardItem("#") != null ||
             Defaults.DashboardDefaults.Header.TitleText.Text.Contains("Executive");
      }

    [STAThread]  public string GetDashboardItemUserFiltersField (string Id)
      {
      DashboardItem Item = DashboardItems.Find(Id);

      if (Item == null)
        return string.Empty;

      SQLStatement SQLStatement = new SQLStatement(GetDashboardItemSqlSelect(Id));
      return SQLStatement.UserFilterField();
      }

    [STAThread]  public string GetDashboardItemUserFiltersFields (string Id)
      {
      DashboardItem Item = DashboardItems.Find(Id);

      return (Item != null) ? GetDashboardItemFields(Id, true) : string.Empty;
      }

    [STAThread]  public string GetDashboardItemUserFiltersFieldChoices (string Id, string Field)
      {
      DashboardItem Item = DashboardItems.Find(Id);

      return (Item == null) ? string.Empty : GetDashboardItemChoices(Id, Field);
      }

    /// <summary>
    /// Rewrites the item's stored SQL for the chosen user-filter field; only DataSources is saved.
    /// </summary>
    [STAThread]  public void UpdateDashboardItemUserFilters (string Id, string Field)
      {
      DashboardItem Item = DashboardItems.Find(Id);
      DataSource DataSource = DashboardItemDataSource(Id);

      if ((Item == null) || (DataSource == null))
        return;

      SQLStatement SQLStatement = new SQLStatement(DataSource.ADO.SqlSelect);
      DataSource.ADO.SqlSelect = SQLStatement.PreparedForUserFilters(Field, Id);

      Save(DataSources);
      }
    }
  }
