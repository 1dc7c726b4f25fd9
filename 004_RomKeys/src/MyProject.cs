using Microsoft.VisualBasic.ApplicationServices;

namespace RomKeys.My
{
	// The application object that Main reads its command line from.
	internal static class MyProject
	{
		internal static ConsoleApplicationBase Application { get; } = new ConsoleApplicationBase();
	}
}
