using AppKit;
using Foundation;

namespace solteTor
{
	static class MainClass
	{
		static void Main(string[] args)
		{
			// Init must run before Main so the Cocoa runtime is set up before the run loop starts.
			NSApplication.Init ();
			NSApplication.Main (args);
		}
	}
}
