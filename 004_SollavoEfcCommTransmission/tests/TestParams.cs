/*
 * Test implementations of the parameter interfaces, filled through plain properties, plus helpers
 * that wrap text as item data and read it back, all as UTF-8.
 */
using System.Text;
using Sollavo.Efc.Comm.Transmission;

namespace SollavoEfcCommTransmission.Tests
{
    /// <summary>
    /// Implements both package and return-bundle parameters, so one object can create a package,
    /// add a bundle or drive Package.
    /// </summary>
    public class BundleParams : IPackageParams, IReturnBundleParams
    {
        public string XmitClientId { get; set; }
        public int ProductId { get; set; }
        public string ProductVersion { get; set; }
        public string TaxpayerTin { get; set; }
        public string TaxpayerName { get; set; }
        /// <summary>
        /// A string here, but the manifest stores it as an int, so it must hold digits, as "42" in
        /// the sample does.
        /// </summary>
        public string ClientReturnId { get; set; }
        public string TaxYear { get; set; }

        public static BundleParams Sample()
        {
            return new BundleParams { XmitClientId = "C-7", ProductId = 2, ProductVersion = "9.1",
                TaxpayerTin = "123456789", TaxpayerName = "Pat Sample", ClientReturnId = "42", TaxYear = "2008" };
        }
    }

    public class EfileParams : IEfileParams
    {
        public string Jurisdiction { get; set; }
        public string IrsServiceCenterId { get; set; }
        public string EfcReturnTypeId { get; set; }
        public int PeriodId { get; set; }
        public IInAdaptor ItemData { get; set; }
    }

    public class BankAppParams : IBankAppItemParams
    {
        public string ClientBankAppId { get; set; }
        public string BankCharacter { get; set; }
        public IInAdaptor ItemData { get; set; }
    }

    public static class Data
    {
        public static ByteArrayIn Of(string text)
        {
            return new ByteArrayIn(Encoding.UTF8.GetBytes(text));
        }

        public static string Text(PackageItem item)
        {
            // Decodes the item's bytes as UTF-8, matching the encoding used by Of.
            return Encoding.UTF8.GetString(item.ItemData);
        }
    }
}
