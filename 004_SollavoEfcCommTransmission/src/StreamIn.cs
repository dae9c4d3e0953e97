/*
 * Supplies a stream's full contents as package item content and leaves the stream rewound.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
namespace Sollavo.Efc.Comm.Transmission
{

	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("C544ACED-400C-4eed-A3DB-2F8EC72DC6B6")]
	public class StreamIn : IInAdaptor
	{

		internal Stream IncomingStream { get; set; }

			public StreamIn(Stream incomingStream)
		{
			IncomingStream= incomingStream;
		}


			#region IInAdaptor Members

		public byte[] ReadFromAdaptor()
		{
			// Length and Position need a seekable stream, and the size is cast to int.
			int count = (int)this.IncomingStream.Length;
			byte [] buffer = new byte[count];
			this.IncomingStream.Position = 0;
			// Loops because Read may return fewer bytes than asked; it stops at count or when Read
			// returns 0.
			for (int read = 0, n = 1; read < count && n > 0; read += n)
				n = this.IncomingStream.Read( buffer, read, count - read );
			this.IncomingStream.Position = 0;
			return buffer;
		}

		#endregion

	}
}
