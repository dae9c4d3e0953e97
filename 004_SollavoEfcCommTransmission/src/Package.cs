using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

using Sollavo.Efc.ArchiveUtils.Zip;
using Sollavo.Efc.WebServiceComms;
using Sollavo.Efc.TransmissionUtils.Extensions;


namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// Assembles the transmission package
	/// </summary>
	public class Package
	{
		IPackageParams adaptorParams;
		readonly ReadOnlyCollectionEx<PackageItem> transmitItems;

	
     
		public Package(IPackageParams adaptorParams, List<PackageItem> transmitItems)
		{
			this.adaptorParams = adaptorParams;

            int count;
            this.transmitItems = new ReadOnlyCollectionEx<PackageItem>(transmitItems); 

            count = 0;
            foreach ( var item in this.transmitItems)
            {
                item.SetArchiveFilename(++count);
            }

		}

        /// <summary>
        /// Reads a ReturnBundle from a zipped package and generates the items
        /// </summary>
        /// <param name="zipFile"></param>
        public Package( ByteArrayIn zipFile )
        {

            using (var archive = new ZipArchiveExtractorWrapper(zipFile))
            {
                var manifest = archive.GetFileBytes(Transmission.Defs.ManifestFileName).ToXmlDocument();

                using ( var toReadFrom = manifest.WriteToStream())
                {

                 
                var info = Transmission.Defs.GetBundleSerializers(manifest);
               
            adaptorParams = (IPackageParams)info.Serializer.Deserialize(toReadFrom);

                //cast the return bundle
                var returnBundle = (Sollavo.Efc.WebServiceComms.ReturnBundle) info.ContentManifest;
                transmitItems = new ReadOnlyCollectionEx<PackageItem>( info.GetItemsInBundle(returnBundle, archive));


                int count = 0;
                foreach (var thisItem in this.transmitItems)
                {
                    thisItem.SetArchiveFilename(++count);
                }
            }
            }
        }

        public ReadOnlyCollectionEx<PackageItem> ItemsInPackage
		{
			get
			{
                return transmitItems;
			}
		}

		public XmlDocument ToXmlDocument()
		{
			XmlDocument doc = new XmlDocument();
			using (System.IO.Stream serializedManifest = this.ToManifestStream())
			{
				doc.Load(serializedManifest);
			}

			return doc;
		}

		/// <summary>
		/// Zips the the instances items assuming there already exist an items manifest
		/// </summary>
		/// <param name="itemsManifest"></param>
		/// <returns></returns>
		public MemoryStream ZipBundleItems( Stream itemsManifest )
		{
			//create a memory stream to hold the zip file
			MemoryStream packageData = new MemoryStream();

			//Archive Items
			using (var builder = new ZipArchiveBuilderWrapper())
			{
				//add the manifest
				builder.Add(Transmission.Defs.ManifestFileName, itemsManifest);
				
					//loop through each item to add to the the manifest file
				foreach (PackageItem item in ItemsInPackage )
				{
					builder.Add(item.ArchiveFilename, item.ItemData);
				}

				
                var archive = builder.ToStream();
                CommonUtils.Utilities.CopyTo(archive, packageData);
                packageData.Flush();
            
			}

            return packageData;
            
			
		}

		/// <summary>
		/// Zips the the instances items and adds a return bundle manifest file
		/// </summary>
		/// <returns></returns>
		public MemoryStream ZipReturnBundleItems()
		{
			//Quick check because we are so lazy
			if (!(this.adaptorParams is IReturnBundleParams ) )
				throw new NotSupportedException("This method only supports zipping return bundles");

			//create a memory stream to hold the zip file
			MemoryStream packageData = new MemoryStream();

			Sollavo.Efc.WebServiceComms.ReturnBundle manifest = GetReturnBundleManifest();
            manifest.FleEfileReportTaxPackageVersion = Defs.FeeCollectReportTaxPackageVersion;
            

			MemoryStream mfStream = new MemoryStream();
			XmlWriterSettings writerSettings = new XmlWriterSettings { Encoding = System.Text.Encoding.UTF8, CloseOutput = false };
			using (XmlWriter wrtr = XmlWriter.Create(mfStream, writerSettings))
			{
                Transmission.Defs.FeeCollectReportTaxPackageSerializer.Serialize(wrtr, manifest);
			}
			mfStream.Position = 0;

			//Archive Items
			using (var builder = new ZipArchiveBuilderWrapper())
			{
				builder.Add(Transmission.Defs.ManifestFileName, mfStream);
				
					//loop through each item to add to the the manifest file
				foreach (PackageItem item in ItemsInPackage )
				{					
					builder.Add(item.ArchiveFilename, item.ItemData);
				}

				var archive = builder.ToStream();
				CommonUtils.Utilities.CopyTo( archive, packageData );
                packageData.Flush();
			}
            return packageData;
		}

		/// <summary>
		/// Gets the return bundle manifest.
		/// </summary>
		/// <returns></returns>
		public Sollavo.Efc.WebServiceComms.ReturnBundle GetReturnBundleManifest()
		{			
			Sollavo.Efc.WebServiceComms.ReturnBundle manifest = new Sollavo.Efc.WebServiceComms.ReturnBundle();
            manifest.ClientReturnId = int.Parse(((IReturnBundleParams)this.adaptorParams).ClientReturnId);
			adaptorParams.Populate( manifest );
			((IReturnBundleParams)this.adaptorParams).PopulateReturnDetail(manifest);

			//add the items

			foreach (PackageItem item in ItemsInPackage )
			{				
				
				var itemManifest = item.ToReturnBundleItemManifest();

				switch (itemManifest.GetType().Name)
				{
					case "TransmissionManifestReturnBundleReturnExport":
						{
                            if (manifest.ReturnExport == null)
                                manifest.ReturnExport = (TransmissionManifestReturnBundleReturnExport)itemManifest;
                            else
                                throw new Exception("Multiple return exports defined");
							break;
						}

					case "TransmissionManifestReturnBundleEFileBankApp":
						{
							manifest.EfileBankApps.Add((TransmissionManifestReturnBundleEFileBankApp)itemManifest);
							break;
						}

					case "TransmissionManifestReturnBundleJFile":
						{
							manifest.JFile=(TransmissionManifestReturnBundleJFile)itemManifest;
							break;
						}

					case "TransmissionManifestReturnBundleEFileAttachment":
						{
							manifest.EFileAttachment=(TransmissionManifestReturnBundleEFileAttachment)itemManifest;
							break;
						}


					default:
						{
							throw new Exception( "Unexpected item type");
						}
				}
			}

			return manifest;			
		}

		/// <summary>
		/// Serializes the package parameters into a readable manifest stream
		/// </summary>
		/// <returns></returns>
		public MemoryStream ToManifestStream()
		{
			return new MemoryStream(this.adaptorParams.Serialize().ToReadableXML());
		}


	}

}
