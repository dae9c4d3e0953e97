using System;
using System.Collections.Generic;
using Sollavo.Efc.TransmissionUtils;
using System.Runtime.InteropServices;


namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// This class represents a type for the bank.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
    [Guid("425039CF-7C9D-4147-B536-82DC6A663CDD")]
	public class Bank
	{
		private static IDictionary<String, Bank> _lookupById;
		private static IDictionary<String, Bank> _lookupByName;
		private static IDictionary<String, Bank> _lookupByEfcType;
		
		protected String _id;
		protected String _name;
		protected String _description;
		protected String _efcType;

		protected Bank(String id, String name, String description, String efcType)
		{
			_id=id;
			_name=name;
			_description=description;
			_efcType=efcType;
		}

		/// <summary>
		/// Represents an an unknown type</summary>
		public static readonly Bank Unknown
						= new Bank("",
							"Unknown",
							"Invalid or Unknown Type",
							"");

		/// <summary>
		/// Represents an an unknown type, same value as 
		/// Unknown</summary>
		public static readonly Bank Null = Unknown;
		public static readonly Bank UNDEFINED = new Bank("?", "Unknown", "", "?");
		public static readonly Bank Chase = new Bank("B", "BankOne", "", "B");
		public static readonly Bank SantaBarbara = new Bank("N", "SantaBarbara", "", "N");
		public static readonly Bank Republicdirect = new Bank("R", "Unknown", "", "R");
		public static readonly Bank RiverCity = new Bank("K", "RiverCity", "", "K");
		public static readonly Bank Republic = new Bank("O", "RefundsNow", "", "O");
		public static readonly Bank CountyBankdirect = new Bank("U", "Unknown", "", "U");

		static Bank()	// Note that this is a Static constructor.
		{
			_lookupById = StaticFieldLookupGenerator.CreateLookup<String, Bank>(delegate(Bank p)
				{ return p.Id; }, StringComparer.Ordinal);
			_lookupByName = StaticFieldLookupGenerator.CreateLookup<String, Bank>(delegate(Bank p)
				{ return p.Name; }, StringComparer.Ordinal);
			_lookupByEfcType = StaticFieldLookupGenerator.CreateLookup<String, Bank>(delegate(Bank p)
				{ return p.EfcType; }, StringComparer.Ordinal);
		}

		/// <summary>
		/// Returns the Id of the type</summary>
		public String Id
		{
			get { return _id; }
		}

		/// <summary>
		/// Returns the Name of the type</summary>
		public String Name
		{
			get { return _name; }
		}

		/// <summary>
		/// Returns the Description of the type</summary>
		public String Description
		{
			get { return _description; }
		}

		/// <summary>
		/// Returns the EfcType of the type (the name in the XML file)</summary>
		public String EfcType
		{
			get { return _efcType; }
		}

		/// <value>Returns a readonly dictionary of this enum by string value</value>
		public static IDictionary<string, Bank> LookupById
		{
			get { return _lookupById; }
		}

		/// <summary>
		/// Matches id with the token defined its description in the XML file.</summary>
		/// <param name="idValue">Id to find a match for</param>
		/// <returns>Null value if no match</returns>
        public static Bank ParseId(String idValue)
		{
			Bank value;
			if (_lookupById.TryGetValue(idValue, out value))
				return value;
            return Bank.Null;
		}
		

		/// <summary>
		/// Matches name with the token defined its description in the XML file.</summary>
		/// <param name="name">Name to find a match for</param>
		/// <returns>Null value if no match</returns>
        public static Bank ParseName(String name)
		{
			Bank value;
			if (_lookupByName.TryGetValue(name, out value))
				return value;
            return Bank.Null;
		}

		/// <summary>
		/// Matches type with the token defined its description in the XML file.</summary>
		/// <param name="type">Type to find a match for</param>
		/// <returns>Null value if no match</returns>
        public static Bank ParseEfcName(String type)
		{
			Bank value;
			if (_lookupByEfcType.TryGetValue(type, out value))
				return value;
            return Bank.Null;
		}


		/// <summary>Implicit cast to a String type because its value is converted to an Id.</summary>
		/// <param name="type"><c>Bank</c> to convert to a <c>String</c> object</param>
		/// <returns>Something</returns>
		public static implicit operator String(Bank type)
		{
			return type.Id;
		}

		/// <summary>Implicit cast to a Bank type because its string value is converted to an Id.</summary>
		/// <param name="id"><c>String</c> to convert to a <c>Bank</c> object</param>
		/// <returns>Something</returns>
		public static implicit operator Bank(String id)
		{
			return Bank.ParseId(id);
		}

		public static bool operator == (Bank x, Bank y)
		{
			// If both are null, or both are same instance, return true.
			if (ReferenceEquals(x, null) && ReferenceEquals(y, null))
				return true;
			else if (ReferenceEquals(x, null) && !ReferenceEquals(y, null))
				return false;
			else if (!ReferenceEquals(x, null) && ReferenceEquals(y, null))
				return false;

			// Return true if the fields match:
			return x.Id == y.Id;
		}
		public static bool operator != (Bank x, Bank y)
		{
			return !(x==y);
		}

		public override bool Equals(Object obj)
		{
			return obj is Bank && this == (Bank)obj;
		}

		public override int GetHashCode()
		{
			return _id.GetHashCode();
		}
		public override string ToString()
		{
			return Name;
		}
	}
}
