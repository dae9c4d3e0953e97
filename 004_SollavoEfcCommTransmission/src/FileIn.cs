/*
 * Supplies a file's bytes as package item content, reading the file on demand.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
namespace Sollavo.Efc.Comm.Transmission
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("E66E16A1-D14A-4849-A76F-53ADA88871E4")]
	public class FileIn : IInAdaptor
	{
		string filename;

		public FileIn( string filename )
		{
			// Only the path is stored; the file is opened in ReadFromAdaptor, so each call reads
			// its current contents.
			this.filename = filename;
		}
		#region IInAdaptor Members

		public byte[] ReadFromAdaptor()
		{
			using ( FileStream fs = File.OpenRead(filename) )
			{
				byte[] buffer = new byte[fs.Length];
				fs.Read( buffer, 0, (int)fs.Length );
				return buffer;
			}

		}
		#endregion



	}
}
