/*
 * Defines the closed set of return families, such as Individual, Payroll and SCORP, as static
 * instances built on BaseType with integer ids. The static constructor builds lookups by id, name
 * and EFC name, and each Parse method returns Unknown instead of a null reference on a miss.
 * Implicit conversions go between a ReturnType and its int id, and equality and hashing use the
 * name. Each family id matches the ReturnType number carried by EfcReturnType entries, for example
 * 8 for Payroll and PayrollQuarterly.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("6C70B198-3DA4-4f41-A12F-70034860425F")
    ]
    public class ReturnType : BaseType
    {
        /// <summary>
        /// Serves as the result of every failed parse and converts to the int 0.
        /// </summary>
        public static readonly ReturnType Unknown           = new ReturnType( 0, "Unknown",           "Invalid or Unknown Type",                                          "Unknown");
        /// <summary>
        /// Same object as Unknown, so Null and Unknown compare equal.
        /// </summary>
        public static readonly ReturnType Null              = Unknown;
        public static readonly ReturnType Payroll           = new ReturnType( 8, "Payroll",           "94x Family of returns (941, pin,  940, 944)",                      "Payroll");
        public static readonly ReturnType Fiduciary         = new ReturnType(12, "Fiduciary",         "1041 Federal family and related state forms",                      "Fiduciary");
        public static readonly ReturnType SCORP             = new ReturnType(13, "SCORP",             "1120S  Federal family and related state forms",                    "SCORP");
        /// <summary>
        /// The name contains a space, so ParseName needs "Business Extension" exactly;
        /// "BusinessExtension" yields Unknown.
        /// </summary>
        public static readonly ReturnType BusinessExtension = new ReturnType(14, "Business Extension","Ext that cover multiple parent returns ie 7004",                "Business Extension");
        public static readonly ReturnType BankApp           = new ReturnType(15, "BankApp",           "Bank applications from efiles",                                    "BankApp");
        public static readonly ReturnType Individual        = new ReturnType( 1, "Individual",        "1040 Federal family and related state forms",                      "Individual");
        public static readonly ReturnType Corporate         = new ReturnType( 2, "Corporate",         "1120  Federal family and related state forms",                     "Corporate");
        public static readonly ReturnType Partnership       = new ReturnType( 3, "Partnership",       "1065 Federal and related state forms",                             "Partnership");
        public static readonly ReturnType NonProfit         = new ReturnType( 4, "NonProfit",         "990 Federal and related state returns",                            "NonProfit");
        public static readonly ReturnType InformationReturns= new ReturnType( 5, "Information Returns", "Federal 1099 (and corrections)",                                   "Information Returns");

        // Properties
        static private IDictionary<int, ReturnType> _lookupById;
        /// <summary>
        /// Exposes the id table itself, so callers can list all registered families keyed by int
        /// id.
        /// </summary>
        static public IDictionary<int, ReturnType> LookupById { get { return _lookupById; } }

        // Properties
        static private IDictionary<string, ReturnType> _lookupByName;

        /// <summary>
        /// Every EfcName here equals the Name, so this table returns the same entries as
        /// _lookupByName.
        /// </summary>
        static private IDictionary<string, ReturnType> _lookupByEfcName;

        // Construction
        protected ReturnType(int id, string name, string description, string efcName)
            : base(id, name, description, efcName)
        {
            _id = id;
            _name = name;
            _description = description;
            _efcName = efcName;
        }

        /// <summary>
        /// Runs after all the static field initializers above, so the generated tables contain
        /// every family instance.
        /// </summary>
        static ReturnType()
        {
            // This generates the dictionaries without explicitly listing the static fields
            _lookupById =                Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<int, ReturnType>(p => p.Id  );
            // Ordinal comparison makes name lookups exact and case-sensitive.
            _lookupByName =              Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, ReturnType>(p => p.Name, StringComparer.Ordinal);
            _lookupByEfcName =           Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, ReturnType>(p => p.EfcName, StringComparer.Ordinal);
        }

        // Parsing
        static public ReturnType ParseId(int idValue)
        {
            ReturnType type;
            // For example ParseId(13) gives SCORP and ParseId(7) gives Unknown.
            if (_lookupById.TryGetValue(idValue, out type))
                return type;
            else
                return Null;
        }

        static public ReturnType ParseName(string name)
        {
            ReturnType type;
            // A name not registered exactly, including one that differs only in case, returns
            // Null.
            if (_lookupByName.TryGetValue(name, out type))
                return type;
            else
                return Null;
        }

        static public ReturnType ParseEfcName(string name)
        {
            ReturnType type;
            // Because EfcName and Name match for every instance, ParseEfcName("Payroll") and
            // ParseName("Payroll") return the same Payroll entry.
            if (_lookupByEfcName.TryGetValue(name, out type))
                return type;
            else
                return Null;
        }

        // Operators
        static public implicit operator int(ReturnType type)
        {
            // Dereferences type, so converting a null ReturnType reference to int throws
            // NullReferenceException.
            return type.Id;
        }

        static public implicit operator ReturnType(int id)
        {
            // Lets an int stand for a family, for example ReturnType r = 15 gives BankApp, and an
            // unregistered value gives Unknown.
            return ParseId(id);
        }

        static public bool operator ==(ReturnType x, ReturnType y)
        {
            // The object casts keep the null checks from calling this operator again.
            if (((object)x == null) && ((object)y == null))
                return true;    // Both refer to a null object
            if (((object)x == null) && ((object)y != null))
                return false;    // One refers to a null object, the other doesn't
            if (((object)x != null) && ((object)y == null))
                return false;    // One refers to a null object, the other doesn't
            // Non-null operands compare by name with ordinal string equality.
            return (x.Name == y.Name);
        }

        static public bool operator !=(ReturnType x, ReturnType y)
        {
            return !(x == y);
        }

        public override bool Equals(object obj)
        {
            // False for null or any argument that is not a ReturnType, so the cast cannot throw.
            return (obj is ReturnType) && (this == (ReturnType)obj);
        }

        public override int GetHashCode()
        {
            // Hashes the name to stay consistent with name-based equality.
            return _name.GetHashCode();
        }

        public override string ToString()
        {
            // Returns the display name, which for BusinessExtension includes the space.
            return this.Name;
        }
    }
}
