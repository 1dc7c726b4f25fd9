using System;
using System.Text;
using DRANEBEX.HostTools.Common.Transport;

namespace PTTransportExample
{
	/// <summary>
	/// Lists the host's ports, each with its transport: pttrans_enumerate_strings is asked for the
	/// length its lists need first, then for the lists.
	/// </summary>
	internal static class Program
	{
		private static int Main()
		{
			UInt16 maxLen = 0, count = 0;
			PTTransport.pttrans_enumerate_strings( ref maxLen, null, null, ref count );
			StringBuilder ports = new StringBuilder( maxLen ), trans = new StringBuilder( maxLen );
			if( PTTransport.pttrans_enumerate_strings( ref maxLen, ports, trans, ref count ) != PTTransport.PTTRANS_SUCCESS )
			{
				Console.WriteLine( "pttrans_enumerate_strings failed" );
				return 1;
			}
			Console.WriteLine( count + " port(s)" );
			string[] portList = ports.ToString().Split( ',' ), transList = trans.ToString().Split( ',' );
			for( int i = 0; i < count; i++ )
				Console.WriteLine( portList[i] + " " + transList[i] );
			return 0;
		}
	}
}
