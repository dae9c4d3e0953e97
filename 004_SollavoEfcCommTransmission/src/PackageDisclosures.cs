using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
	// NOTE: Make sure there are NO virtual functions on this class or it will fail with a very odd RegFree-COM
	//       error.

	[Guid("E97DCF76-BA0F-403f-9702-0155451A78CD")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class PackageDisclosures : Disclosures
	{
		internal TransmissionManifestReturnBundleDisclosureFlags ToReturnBundleItemManifest()
		{
			return new TransmissionManifestReturnBundleDisclosureFlags() 
			{
				Bank = BankAccepted,
				AuditShield = AuditShieldAccepted,
				FeeCollect = FeeCollectAccepted,
				RegionalOffice = RegionalOfficeAccepted
			};
		}

		internal void SetDisclosures(TransmissionManifestReturnBundleDisclosureFlags disclosures)
		{
			if(disclosures == null)
			{
				SetDisclosures(false, false, false, false);
			}
			else
			{
				SetDisclosures(disclosures.Bank, disclosures.AuditShield, disclosures.FeeCollect, disclosures.RegionalOffice);
			}
		}
	}
}
