/*
 * Runs RomKeys.exe under mono as a separate process, with DRANEBEX_BENCH and XDG_DATA_HOME both
 * pointing at a temp folder made for each test, and reads the result file it leaves. A write
 * command must leave an empty result, and the matching read must then return the expected key
 * words.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace RomKeys.Tests
{
	/// <summary>
	/// RomKeys.exe run as its users run it, on a bench of the test's own whose ROM chip is the device
	/// on line 1, with its result folder under an XDG_DATA_HOME of the test's own.
	/// </summary>
	public class RomKeysTests
	{
		private readonly string bench = Path.Combine( Path.GetTempPath(), Path.GetRandomFileName() );

		public RomKeysTests()
		{
			Directory.CreateDirectory( bench );
			File.WriteAllLines( Path.Combine( bench, "devices.txt" ), new[] { @"USB\VID_0A12&PID_0001\6&2A1F0C3 OK DRANEBEX8670", @"USB\VID_0A12&PID_0001\6&2A1F0C4 OK DRANEBEX8635" } );
			File.WriteAllLines( Path.Combine( bench, "1.psr" ), new[] { "&0108 = 3152 322E", "&0299 = 0001", "&029A = 0001" } );
		}

		private string Run( string command )
		{
			// UseShellExecute is false, so "mono" is found through PATH. RomKeys.exe must be in
			// the test output folder, which is used as the working directory.
			ProcessStartInfo info = new ProcessStartInfo( "mono", "RomKeys.exe " + command ) { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory };
			info.EnvironmentVariables["DRANEBEX_BENCH"] = bench;
			info.EnvironmentVariables["XDG_DATA_HOME"] = bench;
			Process romKeys = Process.Start( info );
			// A hung run fails after 60 seconds instead of blocking the suite. Every command, an
			// unknown one included, must exit with 0.
			Assert.True( romKeys.WaitForExit( 60000 ) );
			Assert.Equal( 0, romKeys.ExitCode );
			string result = Path.Combine( bench, "Midland", "BtUpdaterPro", "RomKeysResult.txt" );
			// Null means no result file was written, which differs from an empty result.
			return File.Exists( result ) ? File.ReadAllText( result ) : null;
		}

		[Theory]
		[InlineData( "A2DP_ON", "READ_A2DP", "9330 2C40 09E7 0917 3E40 1619\r\n" )]
		[InlineData( "RIDABKG_NONE", "READ_RIDABKG", "1000 100F 1000 100F 3104 0302 4204 0403 5304 0504 6404 0605 7504 0706 8604 0807 9704 0908 A804 0A09 B904 0B0A CA04 0C0B DB04 0D0C EC04 0E0D FE00 100F FE00 100F\r\n" )]
		public void WritesAKeyThatReadsBack( string write, string read, string expected )
		{
			// Both runs share this test's bench, so the read sees what the write left there.
			Assert.Equal( "", Run( write ) );
			Assert.Equal( expected, Run( read ) );
		}

		[Fact]
		public void ReadsTheRomVersionAsText()
		{
			Assert.Equal( "R1.2", Run( "READ_ROMVERSION" ) );
		}

		[Fact]
		public void AnUnknownCommandLeavesTheDeviceAlone()
		{
			File.Delete( Path.Combine( bench, "devices.txt" ) );
			Assert.Null( Run( "READ_EVERYTHING" ) );
		}
	}
}
