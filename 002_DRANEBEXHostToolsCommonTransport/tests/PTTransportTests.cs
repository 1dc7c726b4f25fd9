/*
 * Runs pttrans_enumerate_strings against a bench folder of two devices. xUnit builds a new
 * instance for each test, so each test gets a fresh folder. The tests check the full listing and
 * the answer to a buffer that is too small.
 */
using System;
using System.IO;
using System.Text;
using Xunit;

namespace DRANEBEX.HostTools.Common.Transport.Tests
{
	/// <summary>
	/// PTTransport through the pttransport stand-in, on a bench of two devices, one in DFU mode.
	/// </summary>
	public class PTTransportTests
	{
		public PTTransportTests()
		{
			string bench = Path.Combine( Path.GetTempPath(), Path.GetRandomFileName() );
			Directory.CreateDirectory( bench );
			File.WriteAllLines( Path.Combine( bench, "devices.txt" ), new[] { @"USB\VID_0A12&PID_FFFF\6&2A1F0C3 OK DRANEBEX8670", @"USB\VID_0A12&PID_0001\6&2A1F0C4 OK DRANEBEX8635" } );
			// The variable is process-wide, so whichever constructor ran last decides the folder
			// every test in this process reads.
			Environment.SetEnvironmentVariable( "DRANEBEX_BENCH", bench );
		}

		[Fact]
		public void ListsThePortsWithTheirTransports()
		{
			UInt16 maxLen = 64, count = 0;
			StringBuilder ports = new StringBuilder( maxLen ), trans = new StringBuilder( maxLen );

			Assert.Equal( PTTransport.PTTRANS_SUCCESS, PTTransport.pttrans_enumerate_strings( ref maxLen, ports, trans, ref count ) );

			Assert.Equal( @"\\.\dranebex0,\\.\dfu0", ports.ToString() );
			Assert.Equal( "USB,USB", trans.ToString() );
			Assert.Equal( 2, count );
			// The ports list is 22 characters; the length reported is one more.
			Assert.Equal( 23, maxLen );
		}

		[Fact]
		public void ATooSmallMaxLenGetsTheLengthNeeded()
		{
			// One below the 23 needed, so the call fails and leaves the buffers and count as they
			// were.
			UInt16 maxLen = 22, count = 0;
			StringBuilder ports = new StringBuilder( "untouched", 64 ), trans = new StringBuilder( 64 );

			Assert.Equal( PTTransport.PTTRANS_FAILURE, PTTransport.pttrans_enumerate_strings( ref maxLen, ports, trans, ref count ) );

			Assert.Equal( 23, maxLen );
			Assert.Equal( "untouched", ports.ToString() );
			Assert.Equal( 0, count );
		}
	}
}
