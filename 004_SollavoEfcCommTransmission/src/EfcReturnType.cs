/*
 * Defines a closed set of EFC return kinds, each a static instance that pairs a string id such as
 * "8-6" with a name, a description and a numeric return type and subtype. The static constructor
 * builds three lookup tables over those instances: by id, by name, and by the type/subtype pair.
 * The Parse methods and the implicit string conversion read those tables and fall back to Unknown
 * instead of returning a null reference. Equality and hashing use the name only, so any two
 * references to the same entry compare equal.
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
    GuidAttribute("E4024729-19DE-4ef8-BCE2-1D4BB0EB8E5B")
    ]
    public class EfcReturnType
    {
        // Export
        public static readonly EfcReturnType BankAppReturn            = new EfcReturnType("15-1", "BankAppReturn", "Bank applications from efiles - Return types that are not ext, 94X  types", 15, 1);
        /// <summary>
        /// The id string is always the return type and subtype joined by a hyphen, here 15 and 13,
        /// and ParseId and ParseEfcTypes find the same instance by those two forms.
        /// </summary>
        public static readonly EfcReturnType BankAppIRALBankApp       = new EfcReturnType("15-13", "BankAppIRALBankApp", "Bank applications from efiles - IRAL Bank App", 15, 13);
        public static readonly EfcReturnType BusinessExtensionExtension= new EfcReturnType("14-2", "BusinessExtensionExtension", "Ext that cover multiple parent returns ie 7004  - Individual and Business Return Types", 14, 2);
        public static readonly EfcReturnType CorporateReturn          = new EfcReturnType("2-1", "CorporateReturn", "1120  Federal family and related state forms - Return types that are not ext, 94X  types", 2, 1);
        public static readonly EfcReturnType CorporateExtension       = new EfcReturnType("2-2", "CorporateExtension", "1120  Federal family and related state forms - Individual and Business Return Types", 2, 2);
        public static readonly EfcReturnType CorporateSBT             = new EfcReturnType("2-14", "CorporateSBT", "1120  Federal family and related state forms - Special case for MI SBT (Single Business Tax)", 2, 14);
        public static readonly EfcReturnType FiduciaryReturn          = new EfcReturnType("12-1", "FiduciaryReturn", "1041 Federal family and related state forms - Return types that are not ext, 94X  types", 12, 1);
        public static readonly EfcReturnType IndividualReturn         = new EfcReturnType("1-1", "IndividualReturn", "1040 Federal family and related state forms - Return types that are not ext, 94X  types", 1, 1);
        public static readonly EfcReturnType IndividualExtension      = new EfcReturnType("1-2", "IndividualExtension", "1040 Federal family and related state forms - Individual and Business Return Types", 1, 2);
        public static readonly EfcReturnType IndividualProperty       = new EfcReturnType("1-15", "IndividualProperty", "1040 Federal family and related state forms - Property Tax Returns such as MNPR", 1, 15);
        public static readonly EfcReturnType IndividualJFile          = new EfcReturnType("1-16", "IndividualJFile", "1040 Federal family and related state forms - JFile Return", 1, 16);
        public static readonly EfcReturnType InformationReturnsReturn = new EfcReturnType("5-1", "InformationReturnsReturn", "Federal 1099 (and corrections) - Return types that are not ext, 94X  types", 5, 1);
        public static readonly EfcReturnType InformationReturnsCorrection = new EfcReturnType("5-3", "InformationReturnsCorrection", "Federal 1099 (and corrections) - Corrected 1099 (info) returns", 5, 3);
        public static readonly EfcReturnType NonProfitReturn          = new EfcReturnType("4-1", "NonProfitReturn", "990 Federal and related state returns - Return types that are not ext, 94X  types", 4, 1);
        public static readonly EfcReturnType NonProfitExtension       = new EfcReturnType("4-2", "NonProfitExtension", "990 Federal and related state returns - Individual and Business Return Types", 4, 2);
        public static readonly EfcReturnType PartnershipReturn        = new EfcReturnType("3-1", "PartnershipReturn", "1065 Federal and related state forms - Return types that are not ext, 94X  types", 3, 1);
        public static readonly EfcReturnType PartnershipExtension     = new EfcReturnType("3-2", "PartnershipExtension", "1065 Federal and related state forms - Individual and Business Return Types", 3, 2);
        public static readonly EfcReturnType PartnershipPayment       = new EfcReturnType("3-18", "PartnershipPayment", "1065 Federal and related state forms - Payment", 3, 18);
        public static readonly EfcReturnType PayrollAnnual940         = new EfcReturnType("8-5", "PayrollAnnual940", "94x Family of returns (941, pin,  940, 944) - Payroll 940 Return Type", 8, 5);
        public static readonly EfcReturnType PayrollQuarterly         = new EfcReturnType("8-6", "PayrollQuarterly", "94x Family of returns (941, pin,  940, 944) - Payroll 941 Return Type", 8, 6);
        public static readonly EfcReturnType PayrollPin               = new EfcReturnType("8-7", "PayrollPin", "94x Family of returns (941, pin,  940, 944) - Payroll 94xReg Return Type", 8, 7);
        public static readonly EfcReturnType PayrollAnnual944         = new EfcReturnType("8-10", "PayrollAnnual944", "94x Family of returns (941, pin,  940, 944) - Payroll 944 Return Type", 8, 10);
        public static readonly EfcReturnType SCORPReturn              = new EfcReturnType("13-1", "SCORPReturn", "1120S  Federal family and related state forms - Return types that are not ext, 94X  types", 13, 1);
        public static readonly EfcReturnType SCORPExtension           = new EfcReturnType("13-2", "SCORPExtension", "1120S  Federal family and related state forms - Individual and Business Return Types", 13, 2);
        /// <summary>
        /// The fallback for every failed parse; its id "0" is the one id without a hyphenated
        /// subtype.
        /// </summary>
        public static readonly EfcReturnType Unknown                  = new EfcReturnType( "0", "Unknown", "Unknown", 0, 0);
        /// <summary>
        /// An alias to the same object as Unknown rather than a separate instance, so a result
        /// equals Null exactly when it equals Unknown.
        /// </summary>
        public static readonly EfcReturnType Null                     = Unknown;

        // Properties
        private string _id;
        private string _name;
        private string _description;
        /// <summary>
        /// Holds the numeric pair as one struct so that the pair can serve as a single dictionary
        /// key in _lookupByEfcTypes.
        /// </summary>
        private TypeBundle types;

        /// <summary>
        /// Filled once by the static constructor and only read afterwards; ParseId looks up keys
        /// here.
        /// </summary>
        static private IDictionary<string, EfcReturnType> _lookupById;
        static private IDictionary<string, EfcReturnType> _lookupByName;
        /// <summary>
        /// Keyed by value: two TypeBundle structs with the same two ints are equal under default
        /// struct equality, so a bundle built fresh in ParseEfcTypes finds the stored entry.
        /// </summary>
        static private IDictionary<TypeBundle, EfcReturnType> _lookupByEfcTypes;

        public string Id { get { return _id; } }
        public string Name { get { return _name; } }
        public string Description { get { return _description; } }

        /// <summary>
        /// Equals the Id of the matching ReturnType family entry for every instance here, for
        /// example 8 for PayrollQuarterly and ReturnType.Payroll, so
        /// ReturnType.ParseId(x.ReturnType) gives the family.
        /// </summary>
        public int ReturnType { get { return types.ReturnType; } }
        public int ReturnSubType { get { return types.ReturnSubType; } }

        // Helper structure to create right tree/hash stuff to get at right return types.
        private struct TypeBundle
        {
            /// <summary>
            /// The comment means 0 is kept as a valid value, which is the pair Unknown registers
            /// under as 0/0.
            /// </summary>
            public int ReturnType { get; set; } // int so we can leave 0 (unknown) out too
            public int ReturnSubType { get; set; }
        }

        // Construction
        protected EfcReturnType(string id, string shortName, string description, int returnType, int returnSubType)
        {
            _id = id;
            _name = shortName;
            _description = description;
            // types is a struct field, so these assignments write straight into this instance's
            // copy; the struct needs no constructor of its own.
            types.ReturnType = returnType;
            types.ReturnSubType = returnSubType;
        }

        /// <summary>
        /// Static field initializers run, in textual order, before this body, so every instance
        /// above already exists when the lookup tables are generated from the class's static
        /// fields.
        /// </summary>
        static EfcReturnType()
        {
            // This generates the dictionaries without explicitly listing the static fields
            _lookupById =   Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, EfcReturnType>(p => p.Id   );
            // Ordinal comparison makes name matching exact and case-sensitive, so
            // "corporatereturn" does not find CorporateReturn and yields Unknown.
            _lookupByName = Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, EfcReturnType>(p => p.Name, StringComparer.Ordinal );
            // Reads the private struct field directly, which the lambda can do because it is
            // written inside the class.
            _lookupByEfcTypes = Sollavo.Efc.TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<TypeBundle, EfcReturnType>(p => p.types);
        }

        /// <summary>
        /// Exposes the id table itself, so callers can enumerate every registered entry by its
        /// string id.
        /// </summary>
        static public IDictionary<string, EfcReturnType> LookupById { get { return _lookupById; } }

        // Parsing
        static public EfcReturnType ParseId(string idValue)
        {
            EfcReturnType type;
            // A missing id returns Null, that is Unknown, so callers test for Unknown rather than
            // for a null reference.
            if (_lookupById.TryGetValue(idValue, out type))
                return type;
            else
                return Null;
        }

        static public EfcReturnType ParseName(string name)
        {
            EfcReturnType type;
            // Looks up the exact short name, for example "PayrollPin" gives the 8-7 entry.
            if (_lookupByName.TryGetValue(name, out type))
                return type;
            else
                return Null;
        }

        static public EfcReturnType ParseEfcTypes(int returnType, int returnSubType)
        {
            EfcReturnType type;
            TypeBundle bundle;
            
            // Create a return bundle around the source ints.
            bundle = new TypeBundle { ReturnSubType = returnSubType, ReturnType = returnType };
           
            if (_lookupByEfcTypes.TryGetValue(bundle, out type))
                return type;
            else
                return Null;
        }

        // Operators

        static public bool operator ==(EfcReturnType x, EfcReturnType y)
        {
            // The casts to object force reference comparison with null; comparing x == null
            // directly would call this same operator again and recurse without end.
            if (((object)x == null) && ((object)y == null))
                return true;    // Both refer to a null object
            if (((object)x == null) && ((object)y != null))
                return false;    // One refers to a null object, the other doesn't
            if (((object)x != null) && ((object)y == null))
                return false;    // One refers to a null object, the other doesn't
            // Both sides are non-null here, so entries compare by name with string equality; two
            // distinct objects with the same name would count as equal.
            return (x.Name == y.Name);
        }

        static public bool operator !=(EfcReturnType x, EfcReturnType y)
        {
            // Defined through == so the two operators always give opposite answers, including for
            // null operands.
            return !(x == y);
        }

        /// <summary>
        /// Lets a bare string stand for an entry, for example EfcReturnType t = "2-14" gives
        /// CorporateSBT, and an unregistered string gives Unknown rather than null.
        /// </summary>
        static public implicit operator EfcReturnType(string id)
        {
            return ParseId(id);
        }

        public override bool Equals(object obj)
        {
            // Any non-EfcReturnType argument, including null, gives false before the cast runs, so
            // the cast never fails.
            return (obj is EfcReturnType) && (this == (EfcReturnType)obj);
        }

        public override int GetHashCode()
        {
            // Hashes the name because equality compares names, so equal entries always hash alike
            // in dictionaries and sets.
            return _name.GetHashCode();
        }
    }
}
