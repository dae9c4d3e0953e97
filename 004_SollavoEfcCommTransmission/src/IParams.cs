/*
 * Declares the COM-visible parameter and adaptor interfaces through which callers describe a
 * package and feed content in or out. IInAdaptor supplies an item's whole content as bytes, and
 * IOutAdaptor receives content as a stream. The other interfaces carry the values that each kind
 * of package item or bundle needs.
 */
using System;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
	[ComVisible(true)]
	[Guid("0A0C31F2-CBD9-4dd8-B09B-ED121D2BD802")]
	public interface IEfileParams
	{
		string Jurisdiction{get;}
		string IrsServiceCenterId{get;}
		string EfcReturnTypeId{get;}
		int PeriodId{get;}
		IInAdaptor ItemData {get;}
	}

	[ComVisible(true)]
	[Guid("C0DD5FFB-81C1-4255-A2A6-669D570B34F8")]
	public interface ICheckPrintItemParams
	{
		string BankCharacter{get;}
		IInAdaptor ItemData{get;}
	}

	[ComVisible(true)]
	[Guid("D78197B0-0E38-456c-A770-4F34661BECB9")]
	public interface IInAdaptor
	{
		/// <summary>
		/// Returns all of the content at once; ByteArrayIn, FileIn and StreamIn implement it.
		/// </summary>
		byte[] ReadFromAdaptor();
	}

	[ComVisible(true)]
	[Guid("953A8E4E-041B-49f5-9F83-FF53BD282E21")]
	public interface IOutAdaptor
	{
		void WriteToAdaptor(System.IO.Stream input);
	}

	[ComVisible(true)]
	[Guid("37E32D64-6E61-4920-93F6-260B9D0F5191")]
	public interface IMailItemParams
	{
		IInAdaptor ItemData{get;}
	}

	[ComVisible(true)]
	[Guid("a0e44c6b-3f5c-4ab3-b0db-d3ca1a1edfe0")]
	public interface IPackageItemParams
	{
		IInAdaptor ItemData{get;}
    }

    [ComVisible(true)]
    [Guid("08B8C43C-185B-43a6-AE0D-9B4E1B06F333")]
    public interface IAttachmentItemParams
    {
        string Name { get; }
        IInAdaptor ItemData { get; }
    }

    [ComVisible(true)]
    [Guid("946f8f99-2387-4bea-8066-31ef84b0dc3a")]
    public interface IVersionItemParams
    {
        string Name { get; }
        string Filename { get; }
        int VersionTypeId { get; }

        string Version { get; }
        bool Uprotected { get; }

     }



		/// <summary>
		/// Package keeps its parameters as this type, and casts the deserialized manifest to it
		/// when it reads a bundle back.
		/// </summary>
		[ComVisible(true)]
	[Guid("8e62e5bd-784e-405c-bb4d-4b70e5b2d65d")]
	public interface IPackageParams
	{
        string XmitClientId { get; }
        int ProductId { get; }
        string ProductVersion { get; }
    }



	[ComVisible(true)]
	[Guid("A48050B9-C690-4b96-8021-DC515BCDC02E")]
	public interface IBankAppItemParams
	{
		string ClientBankAppId{get;}
		string BankCharacter{get;}
		IInAdaptor ItemData{get;}
	}

	[ComVisible(true)]
	[Guid("4d17d9c1-b56b-4a09-bc05-8e54a1881705")]
	public interface IPiggybackStateParams
	{
		string ClientEfileId{get;}
		string JurisdictionId{get;}
	}

	/// <summary>
	/// Package refuses to zip a return bundle unless its parameters also implement this interface.
	/// </summary>
	[ComVisible(true)]
	[Guid("181058a7-5f5c-4875-9a6b-bbc8f7f7878b")]

	public interface IReturnBundleParams
	{
		string TaxpayerTin{get;}
		string TaxpayerName{get;}
		/// <summary>
		/// Package parses this with int.Parse, so it must be decimal integer text such as "1234".
		/// </summary>
		string ClientReturnId{get;}
		string TaxYear{get;}
	}

}
