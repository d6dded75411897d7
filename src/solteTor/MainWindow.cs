using System;

using Foundation;
using AppKit;

namespace solteTor
{
    [Register("MainWindow")]
    public class MainWindow : NSWindow
    {
        /// <summary>
        /// Used by the runtime when wrapping an existing native window object.
        /// </summary>
        public MainWindow (IntPtr handle) : base (handle)
        {
        }

        /// <summary>
        /// Called when the window is created from the nib file.
        /// </summary>
        [Export ("initWithCoder:")]
        public MainWindow (NSCoder coder) : base (coder)
        {
        }

        public override void AwakeFromNib ()
        {
            base.AwakeFromNib ();
        }

        void ReleaseDesignerOutlets ()
        {
        }
    }
}
