/*
 * Defines a closed set of filing periods, each a static instance with an integer id, a name, a
 * description and a one-byte EFC id. The static constructor builds lookups by id, name and EFC id
 * from those instances, and the Parse methods and the implicit int conversion fall back to Unknown
 * on a miss. Equality and hashing use the name, and implicit conversions let a Period stand in for
 * its id and an int stand in for a Period.
 */
using System;
using System.Collections.Generic;

using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("3ACCE1A9-E1AA-4c3c-BCCE-9C86608268CB")
    ]
    public class Period
    {
        protected int _id;
        protected string _name;
        protected string _description;
        protected byte _efcId;
        
        /// <summary>
        /// Unknown and NoPeriod share EFC id 255, so the byte lookup can hold only one entry for
        /// that key and ParseEfcId(255) cannot tell them apart.
        /// </summary>
        public static readonly Period Unknown = new Period(0, "Unknown", "Invalid or Unknown Type", 255);
        /// <summary>
        /// An alias to the same object as Unknown, so a failed parse equals both Null and Unknown.
        /// </summary>
        public static readonly Period Null = Unknown;
        /// <summary>
        /// EFC ids run from 0 for Annual up to 4 for Quarter4, while the ids here run one higher,
        /// from 1 to 5.
        /// </summary>
        public static readonly Period Annual = new Period(1, "Annual", "Annual", 0);
        public static readonly Period Quarter1 = new Period(2, "Quarter1", "Quarter1", 1);
        public static readonly Period Quarter2 = new Period(3, "Quarter2", "Quarter2", 2);
        public static readonly Period Quarter3 = new Period(4, "Quarter3", "Quarter3", 3);
        public static readonly Period Quarter4 = new Period(5, "Quarter4", "Quarter4", 4);
        public static readonly Period NoPeriod = new Period(6, "NoPeriod", "NoPeriod", 255);

        /// <summary>
        /// The three tables are assigned only in the static constructor and are read-only
        /// afterwards; LookupById exposes the first one.
        /// </summary>
        static private IDictionary<int, Period> _lookupById;
        static private IDictionary<string, Period> _lookupByName;
        static private IDictionary<byte, Period> _lookupByEfcId;

        public int Id { get { return _id; } }
        public string Name { get { return _name; } }
        public string Description { get { return _description; } }
        public byte EfcId { get { return _efcId; } }
        public static IDictionary<int, Period> LookupById { get { return _lookupById; } }

        protected Period(int id, string name, string description, byte efcId)
        {
            _id = id;
            _name = name;
            _description = description;
            _efcId = efcId;
        }
        /// <summary>
        /// Static field initializers have already created every instance above before this runs, so
        /// the generated lookups see them all.
        /// </summary>
        static Period()
        {
          // Initialize the dictionaries called out above
          // This generates the dictionaries without explicitly listing the static fields
          _lookupById =   Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<int, Period>(   p => p.Id   );
          // Ordinal comparison makes ParseName exact and case-sensitive, so "annual" returns
          // Unknown.
          _lookupByName = Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, Period>(p => p.Name, StringComparer.Ordinal);
          _lookupByEfcId = Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<byte, Period>(p => p.EfcId);
        }

        static public Period ParseId(int idValue)
        {
            Period type;
            // An unmatched id gives Unknown instead of a null reference.
            if (_lookupById.TryGetValue(idValue, out type))
                return type;
            else
                return Null;
        }

        static public Period ParseName(string name)
        {
            Period type;
            if (_lookupByName.TryGetValue(name, out type))
                return type;
            else
                return Null;
        }

        static public Period ParseEfcId(byte efcId)
        {
            Period type;
            // For example ParseEfcId(2) gives Quarter2 and ParseEfcId(7) gives Unknown.
            if (_lookupByEfcId.TryGetValue(efcId, out type))
                return type;
            else
                return Null;
        }


        static public implicit operator int(Period type)
        {
            // Dereferences type, so converting a null Period reference to int throws
            // NullReferenceException.
            return type.Id;
        }

        static public implicit operator Period(int id)
        {
            // Lets an int stand for a Period, for example Period p = 3 gives Quarter2, and an
            // unregistered id such as 9 gives Unknown.
            return ParseId(id);
        }

        static public bool operator ==(Period x, Period y)
        {
            // Casting to object avoids re-entering this operator while testing for null.
            if (((object)x == null) && ((object)y == null))
                return true;
            if (((object)x == null) && ((object)y != null))
                return false;
            if (((object)x != null) && ((object)y == null))
                return false;
            // Non-null periods compare by name, so Null == Unknown is true because both names are
            // "Unknown".
            return (x.Name == y.Name);
        }

        static public bool operator !=(Period x, Period y)
        {
            return !(x == y);
        }

        public override bool Equals(object obj)
        {
            // Returns false for null or any non-Period argument before the cast.
            return (obj is Period) && (this == (Period)obj);
        }

        public override int GetHashCode()
        {
            // Hashes the name to stay consistent with name-based equality when periods are
            // dictionary keys.
            return _name.GetHashCode();
        }

        public override string ToString()
        {
            return this.Name;
        }
    }
}
