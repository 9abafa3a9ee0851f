/*
 * A plain data holder for a user-string key, its value, formula and a Guid that is empty by
 * default.
 */
using System;

namespace Commands.UI
{
    public class UserStringItem
    {
        public string Key { get; set; }
        public string Value { get; set; } = " ";
        public string Formula { get; set; } = " ";
        public Guid Guid { get; set; } = Guid.Empty;
    }
}
