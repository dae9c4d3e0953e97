/*
 * Supplies an existing byte array as package item content.
 */
using System;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [ComVisible(true)]
    [ClassInterface( ClassInterfaceType.AutoDual)]
    [Guid("158D70F6-5C98-47ea-A91B-B1C3E9D90B39")]
	public class ByteArrayIn : IInAdaptor
	{
		byte[] byteArray;

		public byte[] ByteArray
		{
			get
			{
				return  byteArray;
			}
		}
		
		public ByteArrayIn( byte[] byteArray)
		{
			// A null array is refused at construction, so ReadFromAdaptor never returns null.
			if(byteArray == null )
				throw new ArgumentNullException( "byteArray", "Byte array cannot be null" );
			this.byteArray = byteArray;
		}
		
		#region IInAdaptor Members

		public byte[] ReadFromAdaptor()
		{
			// Returns the held array itself, not a copy.
			return byteArray;
		}

		#endregion
	}
}
