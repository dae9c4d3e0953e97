using System;
using System.Collections.Generic;
using Sollavo.Efc.TransmissionUtils;

namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// Represents an EFC Jurisdiction Type.
	/// </summary>
	[System.Runtime.InteropServices.Guid("562D6622-914D-46f8-B038-07A446F123C7")]
	[System.Runtime.InteropServices.ComVisible(true)]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
	public class Jurisdiction
	{
		/// <summary>
		/// An Alabama jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Alabama = new Jurisdiction(1, "Alabama", "Alabama", "AL");
		/// <summary>
		/// An Alaska jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Alaska = new Jurisdiction(2, "Alaska", "Alaska", "AK");
		/// <summary>
		/// An AmericanSamoa jurisdiction.
		/// </summary>
		public static readonly Jurisdiction AmericanSamoa = new Jurisdiction(3, "AmericanSamoa", "American Samoa", "AS");
		/// <summary>
		/// An Arizona jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Arizona = new Jurisdiction(4, "Arizona", "Arizona", "AZ");
		/// <summary>
		/// An Arkansas jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Arkansas = new Jurisdiction(5, "Arkansas", "Arkansas", "AR");
		/// <summary>
		/// A California jurisdiction.
		/// </summary>
		public static readonly Jurisdiction California = new Jurisdiction(6, "California", "California", "CA");
		/// <summary>
		/// A Colorado jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Colorado = new Jurisdiction(7, "Colorado", "Colorado", "CO");
		/// <summary>
		/// A Connecticut jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Connecticut = new Jurisdiction(8, "Connecticut", "Connecticut", "CT");
		/// <summary>
		/// A Delaware jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Delaware = new Jurisdiction(9, "Delaware", "Delaware", "DE");
		/// <summary>
		/// A DistrictofColumbia jurisdiction.
		/// </summary>
		public static readonly Jurisdiction DistrictofColumbia = new Jurisdiction(10, "DistrictofColumbia", "District of Columbia", "DC");
		/// <summary>
		/// A FederatedStatesofMicronesia jurisdiction.
		/// </summary>
		public static readonly Jurisdiction FederatedStatesofMicronesia = new Jurisdiction(11, "FederatedStatesofMicronesia", "Federated States of Micronesia", "FM");
		/// <summary>
		/// A Florida jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Florida = new Jurisdiction(12, "Florida", "Florida", "FL");
		/// <summary>
		/// A Georgia jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Georgia = new Jurisdiction(13, "Georgia", "Georgia", "GA");
		/// <summary>
		/// A Guam jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Guam = new Jurisdiction(14, "Guam", "Guam", "GU");
		/// <summary>
		/// A Hawaii jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Hawaii = new Jurisdiction(15, "Hawaii", "Hawaii", "HI");
		/// <summary>
		/// A Idaho jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Idaho = new Jurisdiction(16, "Idaho", "Idaho", "ID");
		/// <summary>
		/// A Illinois jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Illinois = new Jurisdiction(17, "Illinois", "Illinois", "IL");
		/// <summary>
		/// A Indiana jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Indiana = new Jurisdiction(18, "Indiana", "Indiana", "IN");
		/// <summary>
		/// A Iowa jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Iowa = new Jurisdiction(19, "Iowa", "Iowa", "IA");
		/// <summary>
		/// A Kansas jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Kansas = new Jurisdiction(20, "Kansas", "Kansas", "KS");
		/// <summary>
		/// A Kentucky jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Kentucky = new Jurisdiction(21, "Kentucky", "Kentucky", "KY");
		/// <summary>
		/// A Louisiana jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Louisiana = new Jurisdiction(22, "Louisiana", "Louisiana", "LA");
		/// <summary>
		/// A Maine jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Maine = new Jurisdiction(23, "Maine", "Maine", "ME");
		/// <summary>
		/// A MarshallIslands jurisdiction.
		/// </summary>
		public static readonly Jurisdiction MarshallIslands = new Jurisdiction(24, "MarshallIslands", "Marshall Islands", "MH");
		/// <summary>
		/// A Maryland jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Maryland = new Jurisdiction(25, "Maryland", "Maryland", "MD");
		/// <summary>
		/// A Massachusetts jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Massachusetts = new Jurisdiction(26, "Massachusetts", "Massachusetts", "MA");
		/// <summary>
		/// A Michigan jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Michigan = new Jurisdiction(27, "Michigan", "Michigan", "MI");
		/// <summary>
		/// A Minnesota jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Minnesota = new Jurisdiction(28, "Minnesota", "Minnesota", "MN");
		/// <summary>
		/// A Mississippi jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Mississippi = new Jurisdiction(29, "Mississippi", "Mississippi", "MS");
		/// <summary>
		/// A Missouri jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Missouri = new Jurisdiction(30, "Missouri", "Missouri", "MO");
		/// <summary>
		/// A Montana jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Montana = new Jurisdiction(31, "Montana", "Montana", "MT");
		/// <summary>
		/// A Nebraska jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Nebraska = new Jurisdiction(32, "Nebraska", "Nebraska", "NE");
		/// <summary>
		/// A Nevada jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Nevada = new Jurisdiction(33, "Nevada", "Nevada", "NV");
		/// <summary>
		/// A NewHampshire jurisdiction.
		/// </summary>
		public static readonly Jurisdiction NewHampshire = new Jurisdiction(34, "NewHampshire", "New Hampshire", "NH");
		/// <summary>
		/// A NewJersey jurisdiction.
		/// </summary>
		public static readonly Jurisdiction NewJersey = new Jurisdiction(35, "NewJersey", "New Jersey", "NJ");
		/// <summary>
		/// A NewMexico jurisdiction.
		/// </summary>
		public static readonly Jurisdiction NewMexico = new Jurisdiction(36, "NewMexico", "New Mexico", "NM");
		/// <summary>
		/// A NewYork jurisdiction.
		/// </summary>
		public static readonly Jurisdiction NewYork = new Jurisdiction(37, "NewYork", "New York", "NY");
		/// <summary>
		/// A NorthCarolina jurisdiction.
		/// </summary>
		public static readonly Jurisdiction NorthCarolina = new Jurisdiction(38, "NorthCarolina", "North Carolina", "NC");
		/// <summary>
		/// A NorthDakota jurisdiction.
		/// </summary>
		public static readonly Jurisdiction NorthDakota = new Jurisdiction(39, "NorthDakota", "North Dakota", "ND");
		/// <summary>
		/// A CommonwealthofNorthernMarianas jurisdiction.
		/// </summary>
		public static readonly Jurisdiction CommonwealthofNorthernMarianas = new Jurisdiction(40, "CommonwealthofNorthernMarianas", "Commonwealth of Northern Marianas", "MP");
		/// <summary>
		/// A Ohio jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Ohio = new Jurisdiction(41, "Ohio", "Ohio", "OH");
		/// <summary>
		/// A Oklahoma jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Oklahoma = new Jurisdiction(42, "Oklahoma", "Oklahoma", "OK");
		/// <summary>
		/// A Oregon jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Oregon = new Jurisdiction(43, "Oregon", "Oregon", "OR");
		/// <summary>
		/// A Palau jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Palau = new Jurisdiction(44, "Palau", "Palau", "PW");
		/// <summary>
		/// A Pennslyvania jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Pennslyvania = new Jurisdiction(45, "Pennslyvania", "Pennslyvania", "PA");
		/// <summary>
		/// A PuertoRico jurisdiction.
		/// </summary>
		public static readonly Jurisdiction PuertoRico = new Jurisdiction(46, "PuertoRico", "Puerto Rico", "PR");
		/// <summary>
		/// A RhodeIsland jurisdiction.
		/// </summary>
		public static readonly Jurisdiction RhodeIsland = new Jurisdiction(47, "RhodeIsland", "Rhode Island", "RI");
		/// <summary>
		/// A SouthCarolina jurisdiction.
		/// </summary>
		public static readonly Jurisdiction SouthCarolina = new Jurisdiction(48, "SouthCarolina", "South Carolina", "SC");
		/// <summary>
		/// A SouthDakota jurisdiction.
		/// </summary>
		public static readonly Jurisdiction SouthDakota = new Jurisdiction(49, "SouthDakota", "South Dakota", "SD");
		/// <summary>
		/// A Tennessee jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Tennessee = new Jurisdiction(50, "Tennessee", "Tennessee", "TN");
		/// <summary>
		/// A Texas jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Texas = new Jurisdiction(51, "Texas", "Texas", "TX");
		/// <summary>
		/// A Federal jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Federal = new Jurisdiction(52, "Federal", "Federal", "US");
		/// <summary>
		/// A Utah jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Utah = new Jurisdiction(53, "Utah", "Utah", "UT");
		/// <summary>
		/// A Vermont jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Vermont = new Jurisdiction(54, "Vermont", "Vermont", "VT");
		/// <summary>
		/// A VirginIslands jurisdiction.
		/// </summary>
		public static readonly Jurisdiction VirginIslands = new Jurisdiction(55, "VirginIslands", "Virgin Islands", "VI");
		/// <summary>
		/// A Virginia jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Virginia = new Jurisdiction(56, "Virginia", "Virginia", "VA");
		/// <summary>
		/// A Washington jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Washington = new Jurisdiction(57, "Washington", "Washington", "WA");
		/// <summary>
		/// A WestVirginia jurisdiction.
		/// </summary>
		public static readonly Jurisdiction WestVirginia = new Jurisdiction(58, "WestVirginia", "West Virginia", "WV");
		/// <summary>
		/// A Wisconsin jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Wisconsin = new Jurisdiction(59, "Wisconsin", "Wisconsin", "WI");
		/// <summary>
		/// A Wyoming jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Wyoming = new Jurisdiction(60, "Wyoming", "Wyoming", "WY");
		/// <summary>
		/// A ChaseBank jurisdiction.
		/// </summary>
		public static readonly Jurisdiction ChaseBank = new Jurisdiction(61, "ChaseBank", "Chase Bank", "B");
		/// <summary>
		/// A RepublicBank jurisdiction.
		/// </summary>
		public static readonly Jurisdiction RepublicBank = new Jurisdiction(62, "RepublicBank", "Republic Bank", "O");
		/// <summary>
		/// A SBBTBank jurisdiction.
		/// </summary>
		public static readonly Jurisdiction SBBTBank = new Jurisdiction(63, "SBBTBank", "SBBT Bank", "N");
		/// <summary>
		/// A RiverCityBank jurisdiction.
		/// </summary>
		public static readonly Jurisdiction RiverCityBank = new Jurisdiction(64, "RiverCityBank", "River City Bank", "K");

        /// <summary>
        /// An EFC jurisdiction.
        /// </summary>
        public static readonly Jurisdiction EFC = new Jurisdiction(65, "EFC", "EFC", "E");

		private static IDictionary<int, Jurisdiction> _lookupById;
		private static IDictionary<string, Jurisdiction> _lookupByName;
		private static IDictionary<string, Jurisdiction> _lookupByEfcType;
		/// <summary>
		/// The ID assigned to this Jurisdiction.
		/// </summary>
		protected int _id;
		/// <summary>
		/// The name of this jurisdiction.
		/// </summary>
		protected string _name;
		/// <summary>
		/// A short description of this jurisdiction.
		/// </summary>
		protected string _description;
		/// <summary>
		/// The EFC Type character specific to this jurisdiction.
		/// </summary>
		protected string _efcType;
		/// <summary>
		/// Represents an unknown or invalid jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Unknown = new Jurisdiction(0, "Unknown", "Invalid or Unknown Type", "");
		/// <summary>
		/// Represents a null jurisdiction.
		/// </summary>
		public static readonly Jurisdiction Null = Unknown;

		/// <summary>
		/// Protected constructor for the enumeration.
		/// </summary>
		/// <param name="id">The ID assigned to this Jurisdiction.</param>
		/// <param name="name">The name of this Jurisdiction.</param>
		/// <param name="description">A short description of this Jurisdiction.</param>
		/// <param name="efcType">The character representing the Jurisdiction Type.</param>
		protected Jurisdiction(int id, string name, string description, string efcType)
		{
			_id = id;
			_name = name;
			_description = description;
			_efcType = efcType;
		}

		/// <summary>
		/// Static constructor to initialize the lookup tables.
		/// </summary>
		static Jurisdiction()
		{
			_lookupById = StaticFieldLookupGenerator.CreateLookup(new Converter<Jurisdiction, int>(delegate(Jurisdiction p) { return p.Id; }));
			_lookupByName = StaticFieldLookupGenerator.CreateLookup(new Converter<Jurisdiction, string>(delegate(Jurisdiction p) { return p.Name; }), StringComparer.Ordinal);
			_lookupByEfcType = StaticFieldLookupGenerator.CreateLookup(new Converter<Jurisdiction, string>(delegate(Jurisdiction p) { return p.EfcType; }), StringComparer.Ordinal);
		}

		/// <summary>
		/// Returns an immutable dictionary of type Jurisdiction using ID as the key.
		/// </summary>
		public static IDictionary<int, Jurisdiction> LookupById
		{
			get { return _lookupById; }
		}

		/// <summary>
		/// Returns the enumerated Jurisdiction based on the Integer value.
		/// </summary>
		/// <param name="idValue">The integer value for which we are searching.</param>
		/// <returns>The associated enumerated value if an integer match is found; otherwise, returns Unknown.</returns>
		public static Jurisdiction ParseId(int idValue)
		{
			Jurisdiction type;
			if (_lookupById.TryGetValue(idValue, out type))
			{
				return type;
			}
			return Null;
		}

		/// <summary>
		/// Returns the enumerated Jurisdiction based on the jurisdiction name value.
		/// </summary>
		/// <param name="name">The string name value for which we are searching.</param>
		/// <returns>The associated enumerated value if a a match is found; otherwise, returns Unknown.</returns>
		public static Jurisdiction ParseName(string name)
		{
			Jurisdiction type;
			if (_lookupByName.TryGetValue(name, out type))
			{
				return type;
			}
			return Null;
		}

		/// <summary>
		/// Returns the enumerated Jurisdiction based on the EFC type value.
		/// </summary>
		/// <param name="type">The string type value for which we are searching.</param>
		/// <returns>The associated enumerated value if a a match is found; otherwise, returns Unknown.</returns>
		public static Jurisdiction ParseEfcName(string type)
		{
			Jurisdiction juType;
			if (_lookupByEfcType.TryGetValue(type, out juType))
			{
				return juType;
			}
			return Null;
		}

		/// <summary>
		/// Public ID value accessor
		/// </summary>
		public int Id
		{
			get { return _id; }
		}

		/// <summary>
		/// Public Name accessor.
		/// </summary>
		public string Name
		{
			get { return _name; }
		}

		/// <summary>
		/// Public Description accessor.
		/// </summary>
		public string Description
		{
			get { return _description; }
		}

		/// <summary>
		/// The EFC type accessor.
		/// </summary>
		public string EfcType
		{
			get { return _efcType; }
		}

		/// <summary>
		/// Implicit Jurisdiction to int conversion.
		/// </summary>
		/// <param name="type">The Jurisdiction to be used in the conversion.</param>
		/// <returns>The integer value of this Jurisdiction.</returns>
		public static implicit operator int(Jurisdiction type)
		{
			return type.Id;
		}

		/// <summary>
		/// Implicit int to Jurisdiction conversion.
		/// </summary>
		/// <param name="id">The integer ID of a Jurisdiction Type.</param>
		/// <returns>The associated conversion if a match was found; otherwise, returns Unknown.</returns>
		public static implicit operator Jurisdiction(int id)
		{
			return ParseId(id);
		}

		/// <summary>
		/// Redefines the equality operator for this object.
		/// </summary>
		/// <param name="x">The left-side operand.</param>
		/// <param name="y">The right-side operand.</param>
		/// <returns>true or false depending on result.</returns>
		public static bool operator ==(Jurisdiction x, Jurisdiction y)
		{
			object left = x;
			object right = y;
			if (left == null && right == null)
			{
				return true;
			}
			else if (left == null && right != null)
			{
				return false;
			}
			else if (left != null && right == null)
			{
				return false;
			}
			else
				return x.Name == y.Name;
		}

		/// <summary>
		/// Redefines the inequality operator for this object.
		/// </summary>
		/// <param name="x">The left-side operand.</param>
		/// <param name="y">The right-side operand.</param>
		/// <returns>true or false depending on result.</returns>
		public static bool operator !=(Jurisdiction x, Jurisdiction y)
		{
			return !(x == y);
		}

		/// <summary>
		/// Overrides the Equals method.
		/// </summary>
		/// <param name="obj">The object to compare to this object.</param>
		/// <returns>True if the object passed in is indeed a Jurisdiction and represents the same thing as this object.</returns>
		public override bool Equals(object obj)
		{
			return obj is Jurisdiction && this == (Jurisdiction)obj;
		}


		/// <summary>
		/// Overrides the HashCode method.
		/// </summary>
		/// <returns>An int representing the hashcode.</returns>
		public override int GetHashCode()
		{
			return _name.GetHashCode();
		}

		/// <summary>
		/// Converts this object to a reasonable string representation
		/// </summary>
		/// <returns>The name of this Jurisdiction.</returns>
		public override string ToString()
		{
			return this.Name;
		}
	}
}
