/*
 * Creates TransmissionPackage instances, taking either a parameter object or explicit values, so
 * COM and .NET callers can supply package settings either way.
 */
using System;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// CommsHandlers.TransmissionPackage main interface for creating a package.
	/// </summary>
	[ComVisible(true)]
    [Guid("162E78D6-B4BF-471e-96AF-952E7F346F93")]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class PackageFactory
	{
		public TransmissionPackage CreatePackage(IPackageParams packageParam)
		{
			// Resolves the raw product id with Product.ParseId, then reuses the explicit overload
			// so construction happens in one place.
			return CreatePackage(
				packageParam.XmitClientId,
				Product.ParseId(packageParam.ProductId),
				packageParam.ProductVersion);
		}

		public TransmissionPackage CreatePackage(String xmitClientId, Product product, String productVersion)
		{
			return new TransmissionPackage(xmitClientId, product, productVersion);
		}
	}
}
