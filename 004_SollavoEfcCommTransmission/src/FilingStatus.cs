/*
 * Defines the fixed set of filing statuses as shared instances, each with an id, a name, a
 * description and an EFC name, and maps ids and names back to those instances. Static dictionaries
 * built from the instances serve the Parse methods, which fall back to Null rather than throwing
 * on an unknown key. Equality and hashing go by Name, and implicit casts convert to and from the
 * integer id.
 */
using System;
using System.Collections.Generic;
namespace Sollavo.Efc.Comm.Transmission               
{
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("48EB23F0-290C-41d1-A401-29FEF905E1C3")]
    public class FilingStatus : BaseType
    {
        #region Static
        protected FilingStatus(int id, string name, string description, string efcName)
            :
            base(id, name, description, efcName)
        {
            _id = id;
            _name = name;
            _description = description;
            _efcName = efcName;
        }

        public static readonly FilingStatus Unknown = new FilingStatus(0, "Unknown", "Invalid or Unknown Type", "Unknown");
        /// <summary>
        /// Null is the same object as Unknown, so the two always compare equal and every failed
        /// lookup returns this instance.
        /// </summary>
        public static readonly FilingStatus Null = Unknown;
        public static readonly FilingStatus Single = new FilingStatus(1, "Single", "", "Single");
        public static readonly FilingStatus MarriedFilingJointly = new FilingStatus(2, "MarriedFilingJoint", "", "MarriedFilingJoint");
        public static readonly FilingStatus MarriedFilingSeparately = new FilingStatus(3, "MarriedFilingSeparately", "", "MarriedFilingSeparately");
        public static readonly FilingStatus HeadOfHousehold = new FilingStatus(4, "HeadOfHousehold", "", "HeadOfHousehold");
        public static readonly FilingStatus QualifyingWidower = new FilingStatus(5, "QualifyingWidower", "", "QualifyingWidower");

        /// <summary>
        /// These initializers run after the instances above because C# runs static field
        /// initializers in text order; moved above them, the lookups would be built before the
        /// instances are assigned.
        /// </summary>
        private static IDictionary<int, FilingStatus> _lookupById = TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<int, FilingStatus>(p => p.Id);
        /// <summary>
        /// Ordinal comparison makes name matching case-sensitive: Single matches, while single
        /// returns Null.
        /// </summary>
        private static IDictionary<string, FilingStatus> _lookupByName = TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, FilingStatus>(p => p.Name, StringComparer.Ordinal);
        private static IDictionary<string, FilingStatus> _lookupByEfcName = TransmissionUtils.StaticFieldLookupGenerator.CreateLookup<string, FilingStatus>(p => p.EfcName, StringComparer.Ordinal);

        public static IDictionary<int, FilingStatus> LookupById
        {
            get { return _lookupById; }
        }

        public static FilingStatus ParseId(int idValue)
        {
            FilingStatus value;
            if (_lookupById.TryGetValue(idValue, out value))
            {
                return value;
            }

            return Null;
        }

        public static FilingStatus ParseName(string name)
        {
            FilingStatus value;
            if (_lookupByName.TryGetValue(name, out value))
            {
                return value;
            }

            return Null;
        }

        public static FilingStatus ParseEfcName(string name)
        {
            FilingStatus value;
            if (_lookupByEfcName.TryGetValue(name, out value))
            {
                return value;
            }

            return Null;
        }

        public static implicit operator int(FilingStatus type)
        {
            // A null FilingStatus throws NullReferenceException here, since there is no instance
            // to read Id from.
            return type.Id;
        }

        public static implicit operator FilingStatus(int id)
        {
            // Unknown ids map to Unknown: for example, 9 gives Unknown with id 0, so casting back
            // does not return the original number.
            return ParseId(id);
        }

        public static bool operator ==(FilingStatus x, FilingStatus y)
        {
            // Casts to object so the null checks use reference comparison instead of calling this
            // operator again.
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
                // Two non-null values are equal when their Names match, even if their ids differ.
                return x.Name == y.Name;
            }
        }

        public static bool operator !=(FilingStatus x, FilingStatus y)
        {
            return !(x == y);
        }

        public override bool Equals(object obj)
        {
            return obj is FilingStatus && this == (FilingStatus)obj;
        }

        public override int GetHashCode()
        {
            // Hashes Name to stay consistent with the Name-based equality.
            return _name.GetHashCode();
        }

        public override string ToString()
        {
            return Name;
        }

        #endregion

    }
}
