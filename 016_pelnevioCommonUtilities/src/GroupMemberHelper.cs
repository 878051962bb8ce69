/*
 * Decides access from comma-separated group lists held by IGroupMember objects. Lists are parsed
 * into sets of trimmed, lower-cased names. A user has access when their list is exactly "*", when
 * the object's list is exactly empty, or when both lists share a non-empty group name.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace pelnevio.Common.Utilities
{
    public class GroupMemberHelper
    {
        public GroupMemberHelper()
        {
        }

        public static HashSet<string> GetGroupsFromGroupsList(string groupsListString)
        {
            // For example, " Admin, Users ,," becomes {"admin", "users", ""}. Empty entries come
            // from extra commas.
            var groups = groupsListString.Split(",".ToCharArray());
            var trimmed = groups.Select((string s) => s.Trim().ToLower());
            return new HashSet<string>(trimmed);
        }

        static bool AreAnyOfGroups1InGroups2(string groups1, string groups2)
        {
            var groupSet1 = GetGroupsFromGroupsList(groups1);
            var groupSet2 = GetGroupsFromGroupsList(groups2);
            // Empty names are skipped, so lists such as ",," never match each other.
            return groupSet1.Any((string groupName) => groupName.Length > 0 && groupSet2.Contains(groupName));
        }

        public static bool HasAccess(IGroupMember userWithGroupMemberships, IGroupMember objectWithRestrictedAccess)
        {
            // Only an exact "*" counts as superuser; " *" does not.
            var access = Operators.CompareString(userWithGroupMemberships.GroupsList, "*", false) == 0; // user is superuser
            access |= Operators.CompareString(objectWithRestrictedAccess.GroupsList, "", false) == 0; // object is not restricted
            // The three checks are OR'd, so any one of them is enough to grant access.
            access |= AreAnyOfGroups1InGroups2(objectWithRestrictedAccess.GroupsList, userWithGroupMemberships.GroupsList);
            return access;
        }
    }
}
