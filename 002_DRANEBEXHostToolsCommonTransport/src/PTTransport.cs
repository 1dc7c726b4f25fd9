using System;
using System.Runtime.InteropServices;
using System.Text;

namespace DRANEBEX.HostTools.Common.Transport
{
	/// <summary>
	/// Static P/Invoke entry points into the native pttransport.dll, which reports the host's
	/// communication ports and transport types.
	/// </summary>
	public sealed class PTTransport
	{
		/// <summary>
		/// Status codes; pttrans_enumerate_strings returns an int status.
		/// </summary>
		public const int PTTRANS_SUCCESS = 0;
		public const int PTTRANS_FAILURE = 1;

        // From pttransport.h:
        // int pttrans_enumerate_strings(unsigned short *maxLen, char *ports, char *trans, unsigned short *count);
        [DllImport("pttransport.dll", CharSet=CharSet.Ansi, CallingConvention=CallingConvention.StdCall)]
        public static extern int pttrans_enumerate_strings(ref UInt16 maxLen, StringBuilder ports, StringBuilder trans, ref UInt16 count);
	}
}
