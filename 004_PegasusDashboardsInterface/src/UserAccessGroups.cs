/*
 * Keeps access groups in a list. A group whose id is a single letter from A to Z is a master group
 * that classifies item ids. Dashboard groups are named by a dashboard id followed by one of those
 * letters. Adding or updating a dashboard sorts its items by master-group letter and builds one
 * group per letter that has any items. Removing an item clears it from every group, then deletes
 * dashboard groups that have become empty.
 */
using System;
using System.Collections.Generic;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class UserAccessGroups : List<UserAccessGroup>
    {
        private void RemoveUnusedUserAccessGroups()
        {
            UserAccessGroup _UserAccessGroup;

            // The loop finds and removes one group at a time, because removing items while
            // enumerating the list would throw.
            while (((_UserAccessGroup = FindUnusedUserAccessGroup()) != null))
                Remove(_UserAccessGroup);
        }

        private bool Unused(UserAccessGroup UserAccessGroup)
        {
            // The length check spares single-letter master groups even when they are empty; a
            // group with no dashboards throws on the [0] index.
            return ((UserAccessGroup.Id.Length > 1) && (UserAccessGroup.AllowedDashboards[0].AllowedItems.Count == 0));
        }

        public void AddDashboard(string Details)
        {
            DashboardDetails details = new DashboardDetails(Details);

            // Example: with items "X1 Y2", where X1 is listed in master group A and Y2 in B, this
            // builds group "<id>A" holding X1 and "<id>B" holding Y2. An item that is in no master
            // group maps to '#', matches no letter and is dropped.
            for (char ch = 'A'; ch <= 'Z'; ch++)
            {
                // Null means no item has been found for this letter, so no group is added;
                // appending to null yields just the item text.
                string itemList = null;

                foreach (string item in details.AllowedItems.Split(' '))
                {
                    if (DashboardItemGroup(item)[0] == ch)
                        itemList += item + " ";
                }
                if (itemList != null)
                    Add(new UserAccessGroup(details.Id + ch.ToString(), itemList.Trim()));
            }
        }

        public void AddDashboardItem(string Id, string Group)
        {
            // There is no null check here, so an unknown Group makes this throw.
            Find(Group).AddItem(Id.ToUpper());
        }

        public string DashboardItemGroup(string Id)
        {
            // The '#' marker is returned when no master group lists the id. Matching ignores case,
            // and the earliest letter that lists the id wins.
            char ch = '#';

            for (char groupId = 'A'; groupId <= 'Z'; groupId++)
            {
                UserAccessGroup userAccessGroup = Find(groupId.ToString());

                if (userAccessGroup != null)
                {
                    foreach (AllowedDashboard allowedDashboard in userAccessGroup.AllowedDashboards)
                    {
                        foreach (AllowedItem allowedItem in allowedDashboard.AllowedItems)
                        {
                            if (string.Compare(allowedItem.Id, Id.Trim(), true) == 0)
                            {
                                ch = groupId;
                                // This break exits only the innermost loop; the checks below carry
                                // the exit outward.
                                break;
                            }
                        }
                        if (ch != '#')
                            break;
                    }
                    if (ch != '#')
                        break;
                }
            }
            return ch.ToString();
        }

        public UserAccessGroup Find(string Id)
        {
            // Matching is exact and case-sensitive, and the result is null when no group has the
            // id.
            return Find((UserAccessGroup UserAccessGroup) => { return (UserAccessGroup.Id == Id); });
        }

        public UserAccessGroup FindUnusedUserAccessGroup()
        {
            return Find(Unused);
        }

        public void RemoveDashboard(string Id)
        {
            for (char ch = 'A'; ch <= 'Z'; ch++)
                Remove(Find(Id.Trim() + ch));
        }

        public void RemoveDashboardItem(string Id)
        {
            foreach (UserAccessGroup group in this )
                group.RemoveItem(Id.Trim().ToUpper());

            RemoveUnusedUserAccessGroups();
        }

        public void UpdateDashboard(string Details)
        {
            DashboardDetails details = new DashboardDetails(Details);

            // An id numerically above this value is left untouched; an id that is not numeric
            // makes long.Parse throw.
            if (long.Parse(details.Id) > 600000000000000000)
                return;

            for (char ch = 'A'; ch <= 'Z'; ch++)
            {
                string itemList = null;

                // Dropping the existing letter group before rebuilding it makes an update replace
                // the group rather than add a duplicate.
                Remove(Find(details.Id + ch));

                foreach (string item in details.AllowedItems.Split(' '))
                {
                    if (DashboardItemGroup(item)[0] == ch)
                        itemList += item + " ";
                }
                if (itemList != null)
                    Add(new UserAccessGroup(details.Id + ch.ToString(), itemList.Trim()));
            }
        }

        public void UpdateDashboardItem(string Id, string Group)
        {
            // Removing and then re-adding moves the item to Group; the removal can also delete
            // dashboard groups that are left empty.
            RemoveDashboardItem(Id);

            UserAccessGroup group = Find(Group);

            if (group != null)
                group.AddItem(Id.ToUpper());
        }
    }
}
