/*
 * Keeps the dashboard items as a list and edits it from detail strings parsed by
 * DashboardItemDetails. A new item is cloned from the item it derives from, updated, and put first
 * in the list. All lookups go through Find and FindIndex, which hide the List versions and compare
 * trimmed ids without regard to case. CustomItems behaves the same but serializes under its own
 * type name, so Utilities.Save writes it to CustomItems.xml.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable, XmlType("DashboardItems")]
    public class DashboardItems : List<DashboardItem>
    {
        public void AddDashboardItem(string Details, string Group)
        {
            DashboardItemDetails Updates = new DashboardItemDetails(Details);
            // An existing item with the same id is dropped first, so adding it again replaces it
            // instead of duplicating it.
            DashboardItem Item = Find(Updates.Id);
            if (Item != null) Remove(Item);
            // The new item starts as a clone of the derivation item, which must already be in the
            // list.
            Item = Find(Updates.Derivation).CloneItem(Updates);
			Item.Update(Updates);
            // The data source id is the new item's id in upper case.
            Item.DataSourceId = Updates.Id.ToUpper();
            Item.Group = Group;
            // Inserting at index 0 puts new and re-added items at the head of the list.
            Insert(0, Item);
        }

        public string DataSourceId(string Details)
        {
            DashboardItemDetails Updates = new DashboardItemDetails(Details);
            DashboardItem Item = Find(Updates.Derivation);
            // Returns the derivation item's data source id, or an empty string when no item has
            // that id.
            if (Item != null) return Item.DataSourceId;
            else return "";
        }

        public void Copy(string Id, string TargetPath)
        {
            DashboardItems Items = new DashboardItems();
            Items.Add(Find(Id));
            // Saved under the DashboardItems root and file name, holding only this one item.
            Utilities.Save(Items, TargetPath);
        }

        new public DashboardItem Find(string Id)
        {
            return base.Find(delegate(DashboardItem DashboardItem)
            {
                return string.Compare(DashboardItem.Id, Id.Trim(), true) == 0;
            });
        }

        new public int FindIndex(string Id)
        {
            return base.FindIndex(delegate(DashboardItem DashboardItem)
            {
                return string.Compare(DashboardItem.Id, Id.Trim(), true) == 0;
            });
        }

        public DashboardItem FindTitle(string Title)
        {
            return base.Find(delegate(DashboardItem DashboardItem)
            {
                return string.Compare(DashboardItem.Title, Title.Trim(), true) == 0;
            });
        }

        public void RemoveDashboardItem(string Id)
        {
            Remove(Find(Id));
        }

        public void ReplaceDashboardItem(string Id, DashboardItem Replacement)
        {
            int Position = FindIndex(Id);
            Console.WriteLine(Position);
            // Precondition: Id is in the list, because a missing id gives -1 and RemoveAt then
            // throws.
            RemoveAt(Position);
            DashboardItem Clone = (DashboardItem)Replacement.Clone();
            // A clone, not the caller's instance, takes the old position, so the order of the list
            // is kept.
            Insert(Position, Clone);
        }        

        public void UpdateDashboardItem(string Details)
        {
            DashboardItemDetails Updates = new DashboardItemDetails(Details);
            DashboardItem Item = Find(Updates.Id);
            // Unknown ids are ignored.
            if (Item != null) Item.Update(Updates);
        }
    }

    [Serializable, XmlType("CustomItems")]
    public class CustomItems : DashboardItems
    {
    }
}
