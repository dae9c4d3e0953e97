/*
 * Writes a stream's contents to a file on disk.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Sollavo.Efc.CommonUtils; 
namespace Sollavo.Efc.Comm.Transmission
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("070AD64C-0209-46aa-9C32-74614062E58D")]
	public class FileOut : IOutAdaptor
	{
		string filename;
		
		public FileOut( string filename )
		{
			this.filename= filename;
		}
		#region IOutAdaptor Members

		public void WriteToAdaptor(Stream input)
		{
			//open the file
			using ( FileStream fs = System.IO.File.Create( filename ) )
			{
				Utilities.CopyTo( input, fs );
				// Flushes the data before the using block closes the file.
				fs.Flush();
			}
				
		}

		#endregion
	}
}
