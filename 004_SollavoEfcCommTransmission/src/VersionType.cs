/*
 * Defines the fixed version kinds Unknown, Form and File as shared instances, each carrying an id,
 * a name, a description and the matching web-service VersionDataType. Static dictionaries built
 * from those instances let ParseId, ParseName and ParseEfcType turn stored or received values back
 * into instances, falling back to Null when nothing matches. EfileItem uses ParseEfcType for
 * manifest version data and ParseId for caller-supplied parameters. Equality and hashing go by
 * Name, and implicit casts convert to and from the integer id.
 */
using System;
using System.Collections.Generic;

using Sollavo.Efc.TransmissionUtils;

namespace Sollavo.Efc.Comm.Transmission
{
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("b184cbe0-1057-4ace-8807-38a2bc56b7b8")]
    public class VersionType
    {
        protected VersionType(int id, string name, string description, WebServiceComms.VersionDataType efcType)
        {
            _id = id;
            _name = name;
            _description = description;
            _efcType = efcType;			
        }

        protected int _id;
        protected string _name;
        protected string _description;
        protected WebServiceComms.VersionDataType _efcType;

        //static

        public static readonly VersionType Unknown = new VersionType(0, "Unknown", "Invalid or Unknown Type", WebServiceComms.VersionDataType.FILE);
        /// <summary>
        /// Null is the same object as Unknown, so a failed lookup returns the Unknown instance.
        /// </summary>
        public static readonly VersionType Null = Unknown;
        public static readonly VersionType Form = new VersionType(1, "Form", "Tax From", WebServiceComms.VersionDataType.FORM);
        public static readonly VersionType File = new VersionType(2, "File", "File Version", WebServiceComms.VersionDataType.FILE);               

        /// <summary>
        /// Declared after the instances so that, with static initializers running in text order,
        /// CreateLookup runs once the instances are assigned.
        /// </summary>
        private static IDictionary<int, VersionType> _lookupById = StaticFieldLookupGenerator.CreateLookup<int, VersionType>(p => p.Id);
        /// <summary>
        /// Name lookup is ordinal, so form in lower case does not match Form and returns Null.
        /// </summary>
        private static IDictionary<string, VersionType> _lookupByName = StaticFieldLookupGenerator.CreateLookup<string, VersionType>(p => p.Name, StringComparer.Ordinal);
        /// <summary>
        /// Keys by the web-service enum, the form in which manifest version entries carry their
        /// type.
        /// </summary>
        private static IDictionary<WebServiceComms.VersionDataType, VersionType> _lookupByEfcType = StaticFieldLookupGenerator.CreateLookup<WebServiceComms.VersionDataType, VersionType>(p => p.EfcType);

        //static properties

        public static IDictionary<int, VersionType> LookupById
        {
            get { return _lookupById; }
        }

        //static methods

        public static VersionType ParseId(int idValue)
        {
            VersionType value;
            if (_lookupById.TryGetValue(idValue, out value))
            {
                return value;
            }
            return Null;
        }

        public static VersionType ParseName(string name)
        {
            VersionType value;
            if (_lookupByName.TryGetValue(name, out value))
            {
                return value;
            }
            return Null;
        }

        public static VersionType ParseEfcType(WebServiceComms.VersionDataType type)
        {
            VersionType value;
            if (_lookupByEfcType.TryGetValue(type, out value))
            {
                return value;
            }
            return Null;
        }
        
        // cast operators

        public static implicit operator int(VersionType type)
        {
            // Throws NullReferenceException when given a null VersionType.
            return type.Id;		
        }

        public static implicit operator VersionType(int id)
        {
            // An unknown id such as 7 yields Unknown with id 0, so casting back does not preserve
            // the number.
            return ParseId(id);
        }

        // equality & comparison

        public static bool operator ==(VersionType x, VersionType y)
        {
            // Casts to object so the null checks compare references and do not call this operator
            // recursively.
            if (((object)x == null) && ((object)y == null))
            {
                return true;
            }
            else if (((object)x == null) && ((object)y != null))
            {
                return false;
            }
            else if (((object)x != null) && ((object)y == null))
            {
                return false;
            }
            else
            {
                // Non-null instances are equal when their names match.
                return x.Name == y.Name;
            }
        }

        public static bool operator !=(VersionType x, VersionType y)
        {
            return !(x == y);
        }

        public override bool Equals(object obj)
        {
            return obj is VersionType && this == (VersionType)obj;
        }

        public override int GetHashCode()
        {
            // Hashing Name keeps GetHashCode consistent with the Name-based equality.
            return _name.GetHashCode();
        }

        public override string ToString()
        {
            return Name;
        }

        // instance properties

        public int Id
        {
            get { return _id; }
        }

        public string Name
        {
            get { return _name; }
        }

        public string Description
        {
            get { return _description; }
        }

        public WebServiceComms.VersionDataType EfcType
        {
            get { return _efcType; }
        }
        
    }
}
