/*
 * Collects a written stream into a byte array that callers read through ByteArray.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Sollavo.Efc.CommonUtils;
namespace Sollavo.Efc.Comm.Transmission
{
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("9812630A-E57E-4b7d-B178-C4EE719E6CF8")]
	public class ByteArrayOut : IOutAdaptor
	{
		byte[] _byteArray;

		public byte[] ByteArray
		{
			get
			{
				return _byteArray;
			}
		}

		public ByteArrayOut()
		{

		}

		#region IOutAdaptor Members
		
		public void WriteToAdaptor(Stream input)
		{
			MemoryStream output = new MemoryStream();
			Utilities.CopyTo( input, output );
			// ByteArray is null until the first write, and each later write replaces the earlier
			// array.
			_byteArray = output.ToArray();
		}

		#endregion
	}
}
