using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Sollavo.Efc.TransmissionUtils;


namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// This class represents a type for the service center.
	/// </summary>
    [ComVisible(true)]
    [Guid("3D6A723A-C55E-4cc5-B975-46E96CA19E60")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
	public class ServiceCenter
	{
		public static readonly ServiceCenter IRSAndover = new ServiceCenter(1, "Andover", "Andover", "etIRSAndover", "C", "A", "AND");
		public static readonly ServiceCenter IRSKansasCity = new ServiceCenter(2, "KansasCity", "KansasCity", "etIRSKansasCity", "F", "K", "KAN");
		public static readonly ServiceCenter IRSFresno = new ServiceCenter(3, "Fresno", "Fresno", "etIRSFresno", "H", "F", "FRE");
		public static readonly ServiceCenter IRSPhiladelphia = new ServiceCenter(4, "Philadelphia", "Philadelphia", "etIRSPhiladelphia", "G", "P", "PHI");
		public static readonly ServiceCenter IRSAustin = new ServiceCenter(5, "Austin", "Austin", "etIRSAustin", "E", "U", "AUS");
		public static readonly ServiceCenter IRSOgden = new ServiceCenter(6, "Ogden", "Ogden", "etIRSOgden", "B", "B", "OGD");
		public static readonly ServiceCenter IRS = new ServiceCenter(7, "1041-Ogden", "1041-Ogden", "etIRS", "B", "B", "OGD");
        public static readonly ServiceCenter MA = new ServiceCenter(8, "MA", "MA", "etMA", "B", "B", "MA");
        public static readonly ServiceCenter MN = new ServiceCenter(9, "MN", "MN", "etMN", "B", "B", "MN");
		
		/// <summary> Represents an an unknown type</summary>
		public static readonly ServiceCenter Unknown
						= new ServiceCenter(
							0,
							"Unknown",
							"Invalid or Unknown Type",
                            "Unknown", "", "", "");

		/// <summary> Represents an an unknown type, same value as Unknown</summary>
		public static readonly ServiceCenter Null = Unknown;
        public static readonly ServiceCenter NonIRS = new ServiceCenter(999, "NonIRS", "Non IRS Service Center", "etNonIRS", "Z", "Z", "NON");

		private static IDictionary<int, ServiceCenter> _lookupById;
		private static IDictionary<String, ServiceCenter> _lookupByName;
		private static IDictionary<String, ServiceCenter> _lookupByEfcType;
		private static IDictionary<String, ServiceCenter> _lookupByIrsProcessingSite;
		private static IDictionary<String, ServiceCenter> _lookupByUtsProcessingSite;
		private static IDictionary<String, ServiceCenter> _lookupByAbbreviation;
		
		
		protected Int32 _id;
		protected String _name;
		protected String _description;
		protected String _efcType;
		protected String _irsProcessingSite;
		protected String _utsProcessingSite;
		protected String _abbreviation;

		protected ServiceCenter(Int32 id, String name, String description, String efcType, String irsProcessingSite, String utsProcessingSite, String abbreviation)
		{
			_id=id;
			_name=name;
			_description=description;
			_efcType=efcType;
			_irsProcessingSite=irsProcessingSite;
			_utsProcessingSite=utsProcessingSite;
			_abbreviation=abbreviation;
		}
		
		static ServiceCenter()	// Note that this is a Static constructor.
		{
			_lookupById = StaticFieldLookupGenerator.CreateLookup<Int32, ServiceCenter>(delegate(ServiceCenter p)
				{ return p.Id; });
			_lookupByName = StaticFieldLookupGenerator.CreateLookup<String, ServiceCenter>(delegate(ServiceCenter p)
				{ return p.Name; }, StringComparer.Ordinal);
			_lookupByEfcType = StaticFieldLookupGenerator.CreateLookup<String, ServiceCenter>(delegate(ServiceCenter p)
				{ return p.EfcType; });
			_lookupByIrsProcessingSite = StaticFieldLookupGenerator.CreateLookup<String, ServiceCenter>(delegate(ServiceCenter p)
				{ return p.IrsProcessingSite; });
			_lookupByUtsProcessingSite = StaticFieldLookupGenerator.CreateLookup<String, ServiceCenter>(delegate(ServiceCenter p)
				{ return p.UtsProcessingSite; });
			_lookupByAbbreviation = StaticFieldLookupGenerator.CreateLookup<String, ServiceCenter>(delegate(ServiceCenter p)
				{ return p.Abbreviation; });
		}

		/// <summary> Returns the Id of the type
		/// </summary>
		public Int32 Id
		{
			get { return _id; }
		}

		/// <summary> Returns the Name of the type
		/// </summary>
		public String Name
		{
			get { return _name; }
		}

		/// <summary> Returns the Description of the type
		/// </summary>
		public String Description
		{
			get { return _description; }
		}

		/// <summary> Returns the EfcType of the type (the name in the XML file)
		/// </summary>
		public String EfcType
		{
			get { return _efcType; }
		}

		/// <summary> Returns the IrsProcessingSite of the type as defined by the IRS
		/// </summary>
		public String IrsProcessingSite
		{
			get { return _irsProcessingSite; }
		}

		/// <summary> Returns the UtsProcessingSite of the type as defined by the Uniform Tax System
		/// </summary>
		public String UtsProcessingSite
		{
			get { return _utsProcessingSite; }
		}

		/// <summary> Returns the Abbreviation of the type 
		/// </summary>
		public String Abbreviation
		{
			get { return _abbreviation; }
		}

		/// <value>Returns a readonly dictionary of this enum by integer value</value>
		public static IDictionary<int, ServiceCenter> LookupById
		{
			get { return _lookupById; }
		}
		
		/// <summary> Matches id with the token defined its description in the XML file.
		/// </summary>
		/// <param name="idValue">Id to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ServiceCenter ParseId(Int32 idValue)
		{
			ServiceCenter value;
			if (_lookupById.TryGetValue(idValue, out value))
				return value;
			return ServiceCenter.Null;
		}

		/// <summary> Matches name with the token defined its description in the XML file.
		/// </summary>
		/// <param name="name">Name to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ServiceCenter ParseName(String name)
		{
			ServiceCenter value;
			if (_lookupByName.TryGetValue(name, out value))
				return value;
			return ServiceCenter.Null;
		}

		/// <summary> Matches type with the token defined its description in the XML file.
		/// </summary>
		/// <param name="type">Type to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ServiceCenter ParseEfcType(String type)
		{
			ServiceCenter value;
			if (_lookupByEfcType.TryGetValue(type, out value))
				return value;
			return ServiceCenter.Null;
		}

		/// <summary> Matches IrsProcessingSite with the token defined its description in the XML file.
		/// </summary>
		/// <param name="type">IrsProcessingSite to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ServiceCenter ParseIrsProcessingSite(String type)
		{
			ServiceCenter value;
			if (_lookupByIrsProcessingSite.TryGetValue(type, out value))
				return value;
			return ServiceCenter.Null;
		}

		/// <summary> Matches UtsProcessingSite with the token defined its description in the XML file.
		/// </summary>
		/// <param name="type">UtsProcessingSite to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ServiceCenter ParseUtsProcessingSite(String type)
		{
			ServiceCenter value;
			if (_lookupByUtsProcessingSite.TryGetValue(type, out value))
				return value;
			return ServiceCenter.Null;
		}

		/// <summary> Matches Abbreviation with the token defined its description in the XML file.
		/// </summary>
		/// <param name="type">Abbreviation to find a match for</param>
		/// <returns>Null value if no match</returns>
		public static ServiceCenter ParseAbbreviation(String type)
		{
			ServiceCenter value;
			if (_lookupByAbbreviation.TryGetValue(type, out value))
				return value;
			return ServiceCenter.Null;
		}


		/// <summary>Implicit cast to a ServiceCenter type because its integer value is converted to an Id.</summary>
		/// <param name="id"><c>Int32</c> to convert to a <c>ServiceCenter</c> object</param>
		/// <returns>Something</returns>
		public static implicit operator ServiceCenter(Int32 id)
		{
			return ServiceCenter.ParseId(id);
		}

		public static bool operator == (ServiceCenter x, ServiceCenter y)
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
		public static bool operator != (ServiceCenter x, ServiceCenter y)
		{
			return !(x==y);
		}

		public override bool Equals(Object obj)
		{
			return obj is ServiceCenter && this == (ServiceCenter)obj;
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
