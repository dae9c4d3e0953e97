using System;
using System.Collections.Generic;
using Sollavo.Efc.TransmissionUtils;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{

	/// <summary>Represents the 'return' (not return/@Type1040NR) subclass type of the TaxReturn, could be 'Return', 'Extension', Quarterly, etc</summary>
    [ComVisible(true)]
    [Guid("8C0AC119-9EB4-4be2-B8FE-E10BC13D56CE")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ReturnSubType : BaseType
	{
		protected ReturnSubType(int id, string name, string description, string efcName) : base (id, name, description, efcName)
		{
			_id = id;
			_name = name;
			_description = description;
			_efcName = efcName;
		}


		/// <summary>Corrected 1099 Info Return</summary>
		public static readonly ReturnSubType Correction	= new ReturnSubType(3,
			"Correction",
			"Corrected 1099 (info) returns",
			"Correction");

		/// <summary>Payment</summary>
		public static readonly ReturnSubType Payment = new ReturnSubType(18,
					"Payment",
					"Payment",
					"Payment");

		/// <summary>Annual 944 Return</summary>
		public static readonly ReturnSubType Annual944 = new ReturnSubType(10,
											"Annual 944",
											"Payroll 944 Return Type",
											"Annual 944");
		
		/// <summary>BankApp</summary>
		public static readonly ReturnSubType IRALBankApp = new ReturnSubType(13,
											"IRAL Bank App",
											"IRAL Bank App",
											"IRAL Bank App");

		/// <summary>Items that are not returns</summary>
		public static readonly ReturnSubType Other = new ReturnSubType(11,
											"Other",
											"Items that are not returns.",
											"Other");
		///  <summary>JFile .xml file</summary>
		public static readonly ReturnSubType JFile = new ReturnSubType(16,
											"JFile",
											"JFile Return",
											"JFile");
		///  <summary>990 Return</summary>
		public static readonly ReturnSubType Return990 = new ReturnSubType(17,
											"Return990",
											"990",
											"Return990");
		/// <summary>1040 type returns that are not an extension and 94x</summary>
		public static readonly ReturnSubType Return = new ReturnSubType(1,
			"Return",
			"Return types that are not ext, 94X  types",
			"Return");

		/// <summary>Extensions</summary>
		public static readonly ReturnSubType Extension = new ReturnSubType(2,
			"Extension",
			"Individual and Business Return Types",
			"Extension");

		/// <summary>Special case for MI SBT (Single Business Tax)</summary>
		public static readonly ReturnSubType SBT = new ReturnSubType(14,
			"SBT",
			"Special case for MI SBT (Single Business Tax)",
			"SBT");

		/// <summary>Property Tax Returns such as MNPR</summary>
		public static readonly ReturnSubType Property = new ReturnSubType(15,
			"Property",
			"Property Tax Returns such as MNPR",
			"Property");

		/// <summary>Annual  '1040 type returns that are not an extension and 944' subclass  940</summary>
		public static readonly ReturnSubType Annual940 = new ReturnSubType(5,
                                            "Annual 940",
                                            "Payroll 940 Return Type",
                                            "Annual 940");
		/// <summary>Quarterly '1040 type returns that are not an extension and 944' subclass  941</summary>
		public static readonly ReturnSubType Quarterly = new ReturnSubType(6,
                                            "Quarterly",
                                            "Payroll 941 Return Type",
                                            "Quarterly");

		/// <summary>Pin '1040 type returns that are not an extension and 944' subclass  94xReg</summary>
		public static readonly ReturnSubType Pin = new ReturnSubType(7,
											"Pin",
											"Payroll 94xReg Return Type",
                                            "Pin");

		/// <summary>Represents an an unknown type</summary>
		public static readonly ReturnSubType Unknown
						= new ReturnSubType(0,
							"Unknown",
							"Invalid or Unknown Type",
                            "Unknown");
		/// <summary>Represents an an unknown type, same value as Unknown</summary>
		public static readonly ReturnSubType Null = Unknown;

		private static IDictionary<Int32, ReturnSubType> _lookupById;
		private static IDictionary<String, ReturnSubType> _lookupByName;
		private static IDictionary<String, ReturnSubType> _lookupByEfcName;

		static ReturnSubType()	// Note that this is a Static constructor.
		{
			_lookupById = StaticFieldLookupGenerator.CreateLookup<Int32, ReturnSubType>(delegate(ReturnSubType p)
				{ return p.Id; });
			_lookupByName = StaticFieldLookupGenerator.CreateLookup<String, ReturnSubType>(delegate(ReturnSubType p)
				{ return p.Name; }, StringComparer.Ordinal);
			_lookupByEfcName = StaticFieldLookupGenerator.CreateLookup<String, ReturnSubType>(delegate(ReturnSubType p)
				{ return p.EfcName; }, StringComparer.Ordinal);
		}

		/// <value>Returns a readonly dictionary of this enum by integer value</value>
		public static IDictionary<int, ReturnSubType> LookupById
		{
			get { return _lookupById; }
		}



		/// <summary>Matches id with the token defined its description in the XML file.</summary>
		/// <param name="idValue">Id to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ReturnSubType ParseId(Int32 idValue)
		{
			ReturnSubType value;
			if (_lookupById.TryGetValue(idValue, out value))
				return value;
			return ReturnSubType.Null;
		}

		/// <summary>Matches name with the token defined its description in the XML file.</summary>
		/// <param name="name">Name to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ReturnSubType ParseName(String name)
		{
			ReturnSubType value;
			if (_lookupByName.TryGetValue(name, out value))
				return value;
			return ReturnSubType.Null;
		}

		/// <summary>Matches name with the token defined its description in the XML file.</summary>
		/// <param name="name">Name to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ReturnSubType ParseEfcName(String name)
		{
			ReturnSubType value;
			if (_lookupByEfcName.TryGetValue(name, out value))
				return value;
			return ReturnSubType.Null;
		}

		/// <summary>Implicit cast to a Integer type because its value is converted to an Id.</summary>
		/// <param name="type"><c>ReturnSubType</c> to convert to a <c>Int32</c> object</param>
		/// <returns>Something</returns>
		public static implicit operator Int32(ReturnSubType type)
		{
			return type.Id;
		}
		/// <summary>Implicit cast to a ReturnSubType type because its integer value is converted to an Id.</summary>
		/// <param name="id"><c>Int32</c> to convert to a <c>ReturnSubType</c> object</param>
		/// <returns>Something</returns>
		public static implicit operator ReturnSubType(Int32 id)
		{
			return ReturnSubType.ParseId(id);
		}

		public static bool operator == (ReturnSubType x, ReturnSubType y)
		{
			// If both are null, or both are same instance, return true.
			if (ReferenceEquals(x, null) && ReferenceEquals(y, null))
				return true;
			else if (ReferenceEquals(x, null) && !ReferenceEquals(y, null))
				return false;
			else if (!ReferenceEquals(x, null) && ReferenceEquals(y, null))
				return false;

			// Return true if the fields match:
			return x.Name == y.Name;
		}
		public static bool operator != (ReturnSubType x, ReturnSubType y)
		{
			return !(x==y);
		}
		public override bool Equals(Object obj)
		{
			return obj is ReturnSubType && this == (ReturnSubType)obj;
		}

		public override int GetHashCode()
		{
			return _name.GetHashCode();
		}
		public override string ToString()
		{
			return Name;
		}
	}
}
