// Stand-in for Xamarin.Mac's AppKit and Foundation, which can't be had off a Mac: a plain C# library,
// written from src/solteTor's calls, with only the members it uses. NSApplication.Main reads
// Info.plist's NSMainNibFile, loads that xib, makes the application's delegate, calls
// DidFinishLaunching, then runs on the main thread what BeginInvokeOnMainThread queues until Ctrl+C,
// then WillTerminate. A window controller loads <nibName>.xib. It prints the window's title when the
// window is ordered front and each label's new text, so that a run can be read.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using AppKit;

namespace Foundation
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class RegisterAttribute : Attribute
    {
        public RegisterAttribute(string name) { Name = name; }
        public string Name { get; }
    }

    [AttributeUsage(AttributeTargets.Constructor | AttributeTargets.Method)]
    public sealed class ExportAttribute : Attribute
    {
        /// <summary>
        /// The selector is dropped here, while Xamarin.Mac's ExportAttribute keeps it in its
        /// Selector property.
        /// </summary>
        public ExportAttribute(string selector) { }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class OutletAttribute : Attribute { }

    public class NSObject : IDisposable
    {
        internal static readonly BlockingCollection<Action> MainQueue = new BlockingCollection<Action>();

        public NSObject() { }
        public NSObject(IntPtr handle) { }
        public NSObject(NSCoder coder) { }

        public virtual void AwakeFromNib() { }

        public void BeginInvokeOnMainThread(Action action) { MainQueue.Add(action); }

        /// <summary>
        /// Dispose does nothing in this stub, unlike Xamarin.Mac, where it releases the native
        /// object behind the handle.
        /// </summary>
        public void Dispose() { }
    }

    public class NSNotification : NSObject { }

    public class NSCoder : NSObject { }
}

namespace AppKit
{
    using Foundation;

    public class NSApplicationDelegate : NSObject
    {
        public virtual void DidFinishLaunching(NSNotification notification) { }
        public virtual void WillTerminate(NSNotification notification) { }
    }

    public class NSApplication : NSObject
    {
        static NSApplication shared;

        public NSApplicationDelegate Delegate { get; set; }

        public static void Init() { shared = new NSApplication(); }

        public static void Main(string[] args)
        {
            var plist = XDocument.Load(Nib.PathOf("Info.plist"));
            var key = plist.Descendants("key").First(k => k.Value == "NSMainNibFile");
            Nib.Load(((XElement)key.NextNode).Value, shared);

            var interrupt = new Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT);
            new System.Threading.Thread(() => { interrupt.WaitOne(); MainQueue.CompleteAdding(); }) { IsBackground = true }.Start();
            shared.Delegate.DidFinishLaunching(new NSNotification());
            foreach (var action in MainQueue.GetConsumingEnumerable())
                action();
            // After Ctrl+C this stub still calls WillTerminate and exits with code 0, whereas a
            // real AppKit application stopped by SIGINT ends without calling WillTerminate.
            shared.Delegate.WillTerminate(new NSNotification());
            Environment.Exit(0);
        }
    }

    public class NSWindow : NSObject
    {
        public NSWindow(IntPtr handle) : base(handle) { }
        public NSWindow(NSCoder coder) : base(coder) { }

        public string Title { get; set; }

        /// <summary>
        /// The stub only writes the title to the console instead of showing the window and making
        /// it key.
        /// </summary>
        public void MakeKeyAndOrderFront(NSObject sender) { Console.WriteLine(Title); }
    }

    public class NSWindowController : NSObject
    {
        readonly string nibName;
        NSWindow window;

        public NSWindowController(IntPtr handle) : base(handle) { }
        public NSWindowController(NSCoder coder) : base(coder) { }
        public NSWindowController(string windowNibName) { nibName = windowNibName; }

        public NSWindow Window
        {
            get
            {
                if (window == null && nibName != null)
                    Nib.Load(nibName, this);
                return window;
            }
            set { window = value; }
        }
    }

    public class NSTextField : NSObject
    {
        string text;
        /// <summary>
        /// Setting the text also prints it, which AppKit's NSTextField does not do.
        /// </summary>
        public string StringValue { get { return text; } set { text = value; Console.WriteLine(value); } }
    }

    public class NSTextFieldCell : NSObject
    {
        string text;
        public string StringValue { get { return text; } set { text = value; Console.WriteLine(value); } }
    }

    /// <summary>
    /// Loads a xib beside the program: makes its objects (a custom class from the class registered
    /// under that name), sets the File's Owner's outlets by name and calls AwakeFromNib.
    /// </summary>
    static class Nib
    {
        internal static string PathOf(string file) { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file); }

        static Type Registered(string name)
        {
            return AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic).SelectMany(a => a.GetExportedTypes())
                .FirstOrDefault(t => t.GetCustomAttribute<RegisterAttribute>(false)?.Name == name);
        }

        static NSObject Create(XElement e)
        {
            var custom = (string)e.Attribute("customClass");
            switch (e.Name.LocalName)
            {
                case "window":
                    var type = custom == null ? typeof(NSWindow) : Registered(custom);
                    var window = (NSWindow)Activator.CreateInstance(type, new object[] { new NSCoder() });
                    window.Title = (string)e.Attribute("title");
                    return window;
                case "textField": return new NSTextField();
                case "textFieldCell": return new NSTextFieldCell();
                case "customObject": return (NSObject)Activator.CreateInstance(Registered(custom), true);
                default: return null;
            }
        }

        internal static void Load(string name, NSObject owner)
        {
            var xib = XDocument.Load(PathOf(name + ".xib"));
            var objects = new Dictionary<string, NSObject>();
            foreach (var e in xib.Descendants())
            {
                var id = (string)e.Attribute("id");
                var o = id == "-2" ? owner : id == null || id.StartsWith("-") ? null : Create(e);
                if (o != null)
                    objects[id] = o;
            }

            var ownerElement = xib.Descendants().First(e => (string)e.Attribute("id") == "-2");
            foreach (var outlet in ownerElement.Descendants("outlet"))
            {
                var property = (string)outlet.Attribute("property");
                for (var t = owner.GetType(); t != null; t = t.BaseType)
                {
                    var p = t.GetProperty(property, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly | BindingFlags.IgnoreCase);
                    if (p != null && p.CanWrite)
                    {
                        p.SetValue(owner, objects[(string)outlet.Attribute("destination")]);
                        break;
                    }
                }
            }

            foreach (var o in objects.Values)
                o.AwakeFromNib();
        }
    }
}
