/*
 * Holds which of four disclosures were accepted, as bits in one DisclosureFlags value, and exposes
 * them both as booleans and as the raw flags for COM and .NET callers. Every property setter and
 * SetDisclosures overload funnels through SetDisclosureFlag, so the getters and ToBitFlags read
 * the same stored bits.
 */
using System;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
	// NOTE: Make sure there are NO virtual functions on this class or it will fail with a very odd RegFree-COM
	//       error.

	[Guid("51CBE3FD-71CA-4926-8A3C-03FAB0563F08")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public partial class Disclosures
	{
		private DisclosureFlags _disclosureFlags;
		private bool _bankAccepted;
		private bool _auditShieldAccepted;
		private bool _feeCollectAccepted;
		private bool _regionalOfficeAccepted;
		
		public Disclosures()
		{ }

		/// <summary>
		/// Stores the value as given, so any bits beyond the four named flags survive here and are
		/// returned by ToBitFlags, unlike with SetDisclosures(DisclosureFlags).
		/// </summary>
		public Disclosures(DisclosureFlags disclosureFlags)
		{
			_disclosureFlags = disclosureFlags;
		}

		public Disclosures(bool bank, bool auditShield, bool feeCollect, bool regionalOffice)
		{
			BankAccepted = bank;
			AuditShieldAccepted = auditShield;
			FeeCollectAccepted = feeCollect;
			RegionalOfficeAccepted = regionalOffice;
		}

		public bool BankAccepted
		{
			// Reads the stored bit, not the _bankAccepted field; the other three getters work the
			// same way.
			get { return (_disclosureFlags & DisclosureFlags.Bank) == DisclosureFlags.Bank; }
			set 
			{
				SetDisclosureFlag(DisclosureFlags.Bank, value);
				_bankAccepted = value;
			}
		}

		public bool AuditShieldAccepted
		{
			get { return (_disclosureFlags & DisclosureFlags.AuditShield) == DisclosureFlags.AuditShield; }
			set 
			{
				SetDisclosureFlag(DisclosureFlags.AuditShield, value);
				_auditShieldAccepted = value;
			}
		}

		public bool FeeCollectAccepted
		{
			get { return (_disclosureFlags & DisclosureFlags.FeeCollect) == DisclosureFlags.FeeCollect; }
			set 
			{
				SetDisclosureFlag(DisclosureFlags.FeeCollect, value);
				_feeCollectAccepted = value;
			}
		}

		public bool RegionalOfficeAccepted
		{
			get { return (_disclosureFlags & DisclosureFlags.RegionalOffice) == DisclosureFlags.RegionalOffice; }
			set 
			{
				SetDisclosureFlag(DisclosureFlags.RegionalOffice, value);
				_regionalOfficeAccepted = value;
			}
		}

		/// <summary>
		/// Sets a bit with OR, and clears it with XOR only when it is already set, because XOR on a
		/// clear bit would turn it on. Example: clearing Bank from Bank|FeeCollect leaves
		/// FeeCollect, and clearing it again changes nothing.
		/// </summary>
		private void SetDisclosureFlag(DisclosureFlags disclosureFlagToSet, bool setFlag)
		{
			if(setFlag)
			{
				_disclosureFlags |= disclosureFlagToSet;
			}
			else if((_disclosureFlags & disclosureFlagToSet) == disclosureFlagToSet)
			{
				_disclosureFlags ^= disclosureFlagToSet;
			}
		}
	
		/// <summary>
		/// Splits the value into four booleans and applies each through its property, so only the
		/// four named bits are copied and any other bits already stored stay as they were.
		/// </summary>
		public void SetDisclosures(DisclosureFlags disclosures)
		{
			SetDisclosures((disclosures & DisclosureFlags.Bank) == DisclosureFlags.Bank,
							(disclosures & DisclosureFlags.AuditShield) == DisclosureFlags.AuditShield,
							(disclosures & DisclosureFlags.FeeCollect) == DisclosureFlags.FeeCollect,
							(disclosures & DisclosureFlags.RegionalOffice) == DisclosureFlags.RegionalOffice);
		}
		
		public void SetDisclosures(IDisclosures disclosures)
		{
			SetDisclosures(disclosures.BankAccepted, disclosures.AuditShieldAccepted, disclosures.FeeCollectAccepted, disclosures.RegionalOfficeAccepted);
		}

		[Obsolete("Use SetDisclosures(DisclosureFlags disclosures) with .NET languages.  This routine is for COM compatibility")]
		public void SetDisclosures(int diclosureFlags)
		{
			SetDisclosures((DisclosureFlags)diclosureFlags);
		}

		protected void SetDisclosures(bool bank, bool auditShield, bool fee, bool regionalOfficeAccepted)
		{
			BankAccepted = bank;
			AuditShieldAccepted = auditShield;
			FeeCollectAccepted = fee;
			RegionalOfficeAccepted = regionalOfficeAccepted;
		}

		public DisclosureFlags ToBitFlags()
		{
			return _disclosureFlags;
		}
	}
}
