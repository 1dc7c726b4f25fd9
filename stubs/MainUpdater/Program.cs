// Stand-in for the main updater, BTPROUpdater.exe and BTGOUpdater.exe, which starts updaterPro and
// gets its result as its argument. Placed under both names, it appends its own file name and its
// arguments as one line to launched.txt in the bench folder named by DRANEBEX_BENCH.
using System;
using System.IO;
using System.Linq;

namespace MainUpdater
{
	internal static class Program
	{
		private static void Main( string[] args )
		{
			string bench = Environment.GetEnvironmentVariable( "DRANEBEX_BENCH" );
			if( string.IsNullOrEmpty( bench ) )
				return;
			// The program may have been started through a Windows path.
			string name = Environment.GetCommandLineArgs()[0].Split( '\\', '/' ).Last();
			File.AppendAllText( Path.Combine( bench, "launched.txt" ), string.Join( " ", new[] { name }.Concat( args ) ) + "\n" );
		}
	}
}
