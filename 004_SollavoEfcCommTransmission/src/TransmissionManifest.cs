/*
 * Describes the manifest.xml of a transmission package as plain classes for XmlSerializer, which
 * maps each public property to a child element of the same name. TransmissionManifest holds the
 * package-level records and an array of return bundles. Each bundle holds its e-files, and each
 * e-file holds version data, attachments, a bank app and an IRAL app. Every ArchiveFilename names
 * the zip entry that carries that record's data. Each bool property ending in Specified is never
 * written as an element; it tells XmlSerializer whether to write the value-typed property of the
 * same stem, and reading sets it when that element is present.
 */
using System;
using System.Xml.Serialization;

namespace Sollavo.Efc.WebServiceComms
{
    // The manifest.xml of a transmission package: plain XmlSerializer classes.

    public enum ProcessingDirectiveType
    {
        /// <summary>
        /// Enum members are written and read by their names, such as BankTest, so renaming a member
        /// changes the text expected in the XML.
        /// </summary>
        PreProcessStatus,
        Live,
        ATSTest,
        PATSTest,
        BankTest,
        Training,
        QATest
    }

    public enum VersionDataType
    {
        /// <summary>
        /// FORM and FILE are the only texts an element of this type may hold; any other text fails
        /// deserialization.
        /// </summary>
        FORM,
        FILE
    }

    [Serializable]
    public class TransmissionManifest
    {
        public string Product { get; set; }
        public string XmitClientId { get; set; }
        public string ProductVersion { get; set; }
        public TransmissionManifestSystemSnapshot SystemSnapshot { get; set; }
        public TransmissionManifestFeePaymentRecord FeePaymentRecord { get; set; }
        public TransmissionManifestCheckPrintRecord CheckPrintRecord { get; set; }
        /// <summary>
        /// Arrays without an XmlElement attribute are written as one wrapper element holding one
        /// element per entry, named after the entry's type; a null array is left out.
        /// </summary>
        public TransmissionManifestBankAppFix[] BankAppFix { get; set; }
        public TransmissionManifestBankAppUpdate[] BankAppUpdate { get; set; }
        public TransmissionManifestMail[] Mail { get; set; }
        public TransmissionManifestReturnBundle[] ReturnBundle { get; set; }
    }

    [Serializable]
    public class TransmissionManifestSystemSnapshot
    {
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestFeePaymentRecord
    {
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestCheckPrintRecord
    {
        public string BankName { get; set; }
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestBankAppFix
    {
        public string ClientBankAppId { get; set; }
        public string BankName { get; set; }
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestBankAppUpdate
    {
        public string ClientBankAppId { get; set; }
        public string BankName { get; set; }
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestMail
    {
        /// <summary>
        /// Holds the destination EFINs; as a string array with no XmlElement attribute, each one is
        /// written as a string element inside the ToEFIN element.
        /// </summary>
        public string[] ToEFIN { get; set; }
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundle
    {
        public string ClientReturnId { get; set; }
        public string ClientReturnName { get; set; }
        public string Name { get; set; }
        public string TIN { get; set; }
        public string TaxYear { get; set; }
        public string FilingStatus { get; set; }
        public ProcessingDirectiveType ProcessingDirective { get; set; }
        /// <summary>
        /// When this is false, ProcessingDirective is left out on write; on read, an absent element
        /// leaves the directive at PreProcessStatus and this flag false.
        /// </summary>
        [XmlIgnore]
        public bool ProcessingDirectiveSpecified { get; set; }
        public bool AuditShield { get; set; }
        [XmlIgnore]
        public bool AuditShieldSpecified { get; set; }
        /// <summary>
        /// Its four flags have no Specified partners, so each of them is written whenever the
        /// DisclosureFlags object itself is set.
        /// </summary>
        public TransmissionManifestReturnBundleDisclosureFlags DisclosureFlags { get; set; }
        public TransmissionManifestReturnBundleDBUpdate DBUpdate { get; set; }
        public TransmissionManifestReturnBundleEFile[] EFile { get; set; }
        public TransmissionManifestReturnBundleReturnExport ReturnExport { get; set; }
        public TransmissionManifestReturnBundleJFile JFile { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleDisclosureFlags
    {
        public bool Bank { get; set; }
        public bool AuditShield { get; set; }
        public bool FeeCollect { get; set; }
        public bool RegionalOffice { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleDBUpdate
    {
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleReturnExport
    {
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleJFile
    {
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleEFile
    {
        public string ClientEfileId { get; set; }
        public string Jurisdiction { get; set; }
        public string JurisdictionReturnId { get; set; }
        public string ServiceCenter { get; set; }
        public string ArchiveFilename { get; set; }
        public string EFIN { get; set; }
        /// <summary>
        /// uint keeps the count non-negative; like the other Specified pairs, the count is written
        /// only when InfoReturnCountSpecified is true.
        /// </summary>
        public uint InfoReturnCount { get; set; }
        [XmlIgnore]
        public bool InfoReturnCountSpecified { get; set; }
        public string MainForm { get; set; }
        /// <summary>
        /// A byte, so the period code must lie between 0 and 255.
        /// </summary>
        public byte Period { get; set; }
        public string ReturnType { get; set; }
        public string ReturnSubType { get; set; }
        public bool Unprotected { get; set; }
        [XmlIgnore]
        public bool UnprotectedSpecified { get; set; }
        /// <summary>
        /// decimal keeps the amount exact in the XML text; for example, 125.5 is written as 125.5.
        /// </summary>
        public decimal RefundAmount { get; set; }
        [XmlIgnore]
        public bool RefundAmountSpecified { get; set; }
        public TransmissionManifestReturnBundleEFilePiggybackState PiggybackState { get; set; }
        public TransmissionManifestReturnBundleEFileVersion[] VersionData { get; set; }
        public TransmissionManifestReturnBundleEFileAttachment[] Attachment { get; set; }
        /// <summary>
        /// A single bank app, unlike the list in the ReturnBundle manifest, so an e-file holds at
        /// most one.
        /// </summary>
        public TransmissionManifestReturnBundleEFileBankApp BankApp { get; set; }
        public TransmissionManifestReturnBundleEFileIRALApp IRALApp { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleEFilePiggybackState
    {
        public string ClientEfileId { get; set; }
        public string Jurisdiction { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleEFileVersion
    {
        public string Name { get; set; }
        public string FileName { get; set; }
        public VersionDataType Type { get; set; }
        public string Version { get; set; }
        public bool Unprotected { get; set; }
        [XmlIgnore]
        public bool UnprotectedSpecified { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleEFileAttachment
    {
        public string Filename { get; set; }
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleEFileBankApp
    {
        public string ClientBankAppId { get; set; }
        public string BankName { get; set; }
        public string ArchiveFilename { get; set; }
    }

    [Serializable]
    public class TransmissionManifestReturnBundleEFileIRALApp
    {
        public string ArchiveFilename { get; set; }
    }
}
