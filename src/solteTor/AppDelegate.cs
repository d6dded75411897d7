using System;
using System.Reflection;
using AppKit;
using Foundation;
using dortaTorLibrary;
using System.Timers;

namespace solteTor
{
    [Register ("AppDelegate")]
    public class AppDelegate : NSApplicationDelegate
    {
        MainWindowController mainWindowController;
		DesktopCaptureServer captureServer;
		Timer updateTimer;

        public AppDelegate()
        {
        }

        public override void DidFinishLaunching(NSNotification notification)
        {
			captureServer = new DesktopCaptureServer ();
			captureServer.Start ();

			// System.Timers fires on a thread-pool thread every 1000 ms, not on the UI thread.
			updateTimer = new Timer (1000);
			updateTimer.Elapsed += timerElapsed;
			updateTimer.Enabled = true;

            mainWindowController = new MainWindowController();
            // Title shows the version of the assembly that defines the capture server.
            mainWindowController.Window.Title = "calneRel Desktop Capture for NDI - " + Assembly.GetAssembly (captureServer.GetType ()).GetName().Version.ToString();
            mainWindowController.Window.MakeKeyAndOrderFront(this);
        }

		public void timerElapsed(object sender, EventArgs e)
		{
			// Labels are AppKit views, so the update is marshalled to the main thread.
			BeginInvokeOnMainThread (delegate
			{
				this.mainWindowController.UpdateLabels ("Ready (" + captureServer.Connections + " connections)", captureServer.FPS + " FPS");
			});
		}

        public override void WillTerminate(NSNotification notification)
        {
			// Null if the app quits before launch finished.
			if (captureServer != null) {
				captureServer.Stop ();
			}
		}

        void ReleaseDesignerOutlets ()
        {
        }
    }
}
