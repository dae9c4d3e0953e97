/*
 * Holds disclosure acceptance as a combinable flags value that XmlSerializer writes as an
 * attribute.
 */
using System;
using System.Xml.Serialization;

using Sollavo.Efc.TransmissionUtils;

namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// The values are powers of two, so they combine: Bank | FeeCollect is 5.
	/// </summary>
	[Flags]
	public enum DisclosureFlags
	{
		NoDisclosureFlagsSet = 0,
		Bank = 1,
		AuditShield = 2,
		FeeCollect = 4,
		RegionalOffice = 8
	}

	public interface IDisclosures
	{
		bool BankAccepted{ get; }
		bool AuditShieldAccepted{ get; }
		bool FeeCollectAccepted{ get; }
		bool RegionalOfficeAccepted{ get; }
	}

	[Serializable()]
	public partial class Disclosures
	{
		[NonSerialized]
		private bool test;

		[NonSerialized]
		DisclosureFlags disclosureFlags;

		[NonSerialized]
		DisclosureFlags serializableFlags;


		[XmlIgnore]
		public bool Test
		{
			get { return test; }
			set { test = value; }
		}
		
		[XmlIgnore]
		public DisclosureFlags Flags
		{
			get
			{
				return disclosureFlags;
			}
			// Both setters write both fields, so Flags and SerializableFlags always agree, and
			// deserializing the SerializableFlags attribute also restores Flags.
			set
			{
				disclosureFlags = value;
				SerializableFlags = value;
			}
		}

		[XmlAttribute("SerializableFlags")]
		public DisclosureFlags SerializableFlags
		{
			get { return serializableFlags;	}
			set { serializableFlags = value; disclosureFlags = value; }
		}
	}
}
