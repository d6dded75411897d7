using System;
using Foundation;
using AppKit;

namespace solteTor
{
    [Register("MainWindowController")]
    public class MainWindowController : NSWindowController
    {
        #region Constructors

        public MainWindowController (IntPtr handle) : base (handle)
        {
        }

        [Export ("initWithCoder:")]
        public MainWindowController (NSCoder coder) : base (coder)
        {
        }

        /// <summary>
        /// Loads the window from the nib named "MainWindow".
        /// </summary>
        public MainWindowController () : base ("MainWindow")
        {
        }

        #endregion
        public override void AwakeFromNib ()
        {
            base.AwakeFromNib ();
        }

        //strongly typed window accessor
        public new MainWindow Window {
            get {
                // Cast fails if the nib's window is not registered as MainWindow.
                return (MainWindow)base.Window;
            }
        }

        [Outlet]
        NSTextField FPSLabel { get; set; }
        [Outlet]
        NSTextFieldCell ReadyLabel { get; set; }

        void ReleaseDesignerOutlets ()
        {
            if (ReadyLabel != null) {
                ReadyLabel.Dispose ();
                ReadyLabel = null;
            }
            if (FPSLabel != null) {
                FPSLabel.Dispose ();
                FPSLabel = null;
            }
        }

        /// <summary>
        /// Must run on the main thread; outlets are null until the nib has loaded.
        /// </summary>
        public void UpdateLabels(String ready, String fps)
        {
            ReadyLabel.StringValue = ready;
            FPSLabel.StringValue = fps;
        }
    }
}
