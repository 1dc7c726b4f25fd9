// Stand-in for DRANEBEX\DFUUpdateConsole.exe, the console that downloads a .dfu image into the
// headset's flash chip. "--dwFile F --logFile L [--btgo]": it writes its progress to L and copies F
// to N.dfu of the device on line N of devices.txt in the bench folder named by DRANEBEX_BENCH.
using System;
using System.IO;
using System.Linq;
using System.Threading;

namespace DFUUpdateConsole
{
	internal static class Program
	{
		private static int Main( string[] args )
		{
			string dwFile = null, logFile = null;
			bool btgo = false;
			for( int i = 0; i < args.Length; i++ )
			{
				if( args[i] == "--dwFile" && i + 1 < args.Length )
					dwFile = args[++i];
				else if( args[i] == "--logFile" && i + 1 < args.Length )
					logFile = args[++i];
				else if( args[i] == "--btgo" )
					btgo = true;
			}
			if( dwFile == null || logFile == null )
				return 1;

			File.WriteAllText( logFile, "DFUUpdateConsole Ver 1.00\n" );
			string bench = Environment.GetEnvironmentVariable( "DRANEBEX_BENCH" ) ?? "";
			string devicesFile = Path.Combine( bench, "devices.txt" );
			string[] devices = bench != "" && File.Exists( devicesFile ) ? File.ReadAllLines( devicesFile ) : new string[0];
			// The first device in DFU mode, else the first one whose chip is the flash chip.
			string chip = btgo ? "BC5-MM (elv)" : "DRANEBEX8670";
			int device = Array.FindIndex( devices, d => d.StartsWith( @"USB\VID_0A12&PID_FFFF", StringComparison.OrdinalIgnoreCase ) );
			if( device < 0 )
				device = Array.FindIndex( devices, d => d.StartsWith( @"USB\VID_0A12&PID_0001", StringComparison.OrdinalIgnoreCase ) && d.Split( new[] { ' ' }, 3 ).Skip( 2 ).FirstOrDefault() == chip );
			if( device < 0 )
			{
				File.AppendAllText( logFile, "Wait for device... NOT Found\n" );
				return 1;
			}
			File.AppendAllText( logFile, "Wait for device... Found\n" );

			byte[] image;
			try
			{
				image = File.ReadAllBytes( dwFile );
			}
			catch( Exception )
			{
				return 1;
			}
			File.AppendAllText( logFile, "Download\n" );
			using( FileStream target = File.Create( Path.Combine( bench, device + ".dfu" ) ) )
			{
				for( int percent = 0; percent <= 100; percent += 10 )
				{
					int from = image.Length * Math.Max( percent - 10, 0 ) / 100;
					target.Write( image, from, image.Length * percent / 100 - from );
					File.AppendAllText( logFile, percent + "\r" );
					Thread.Sleep( 300 );
				}
			}
			File.AppendAllText( logFile, "Finished\n" );
			// After the download the device leaves DFU mode.
			devices[device] = devices[device].Replace( "PID_FFFF", "PID_0001" );
			File.WriteAllLines( devicesFile, devices );
			return 0;
		}
	}
}
