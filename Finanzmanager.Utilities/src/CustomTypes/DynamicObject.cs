using System;
using System.Collections.Generic;
using System.Dynamic;

namespace Finanzmanager.Utilities.CustomTypes
{
    /// <summary>
    /// Wrapper for DynamicObject for xml parsing to a controllable object (like in JS).
    /// </summary>
    public class DynamicObject : System.Dynamic.DynamicObject
    {
        public DynamicObject() : base()
        {
        }

        public int Count
        {
            get
            {
                return Dictionary.Count;
            }
        }

        /// <summary>
        /// Member names are lowercased on both get and set, so obj.Amount and obj.amount refer to
        /// the same entry.
        /// </summary>
        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            string member = binder.Name.ToLower();
            return Dictionary.TryGetValue(member, out result);
        }
        public override bool TrySetMember(SetMemberBinder binder, object value)
        {
            string member = binder.Name.ToLower();
            Dictionary[member] = value;
            return true;
        }
        /// <summary>
        /// Sets keys that are not valid C# identifiers, for example names taken from XML; a null
        /// Name throws.
        /// </summary>
        public bool SetKeyValueMember(string Name, object Value)
        {
            Dictionary[Name.ToLower()] = Value;
            return true;
        }
        /// <summary>
        /// Lowercases Name, like the setters, so a mixed-case name is found.
        /// </summary>
        public bool ContainsKey(string Name)
        {
            return Dictionary.ContainsKey(Name.ToLower());
        }
        private Dictionary<string, object> Dictionary { get; set; } = new Dictionary<string, object>();
    }
}
