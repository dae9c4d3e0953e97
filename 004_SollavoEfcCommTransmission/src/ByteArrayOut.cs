using System;
using System.IO;
using System.Runtime.InteropServices;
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
			_byteArray = new byte[ input.Length];
			input.Read( _byteArray, 0, (int)input.Length);
		}

		#endregion
	}
}
