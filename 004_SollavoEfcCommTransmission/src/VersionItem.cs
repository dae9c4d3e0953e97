/*
 * Holds version details for one named file and converts them to a return bundle version entry.
 * Unlike the package item classes, it carries no content bytes and is not a PackageItem.
 */
using System;
using System.Runtime.InteropServices;
using EfcType = Sollavo.Efc.WebServiceComms.TransmissionManifestReturnBundleEFileVersion;


namespace Sollavo.Efc.Comm.Transmission
{

    [ComVisible( true )]
    [ClassInterface( ClassInterfaceType.AutoDual )]
    [Guid( "607ff88d-6011-42c3-994d-e444edf4af51" )]
	public class VersionItem
	{
        private string name;
        private string filename;
		private VersionType versionType;
        private string version;
		private bool unprotected;

		public string Name
		{
			get
			{
				return name;
			}
        }

		public string Filename
			{
			get
			{
				return filename;
			}
		}

		public VersionType VersionType
			{
			get
			{
                return versionType;
			}
		}

		public string Version
		{
			get
			{
				return version;
			}
		}

		public bool Unprotected
		{
			get
			{
				return unprotected;
			}
		}

		/// <summary>
		/// The values are fixed at construction, and the class exposes no setters.
		/// </summary>
		internal VersionItem(string name, string filename, VersionType versionType, string version, bool unprotected )
		{
			this.name = name;
			this.filename = filename;
			this.versionType = versionType;
			this.version = version;
			this.unprotected = unprotected;
		}

		/// <summary>
		/// Type comes from VersionType.EfcType, and UnprotectedSpecified is set to true so that
		/// XmlSerializer writes Unprotected even when it is false.
		/// </summary>
		internal EfcType ToVersionDataManifest()
		{
			return new EfcType
			{
				FileName= Filename,
				Name = Name,
				Type=this.VersionType.EfcType,
				UnprotectedSpecified = true,
				Unprotected=Unprotected,
				Version=Version
			};

		}
	}

}
