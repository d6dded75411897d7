/*
 * Starts solteTor.exe under mono and collects each line of its standard output in a queue. It
 * first waits for the window title, which carries the dortaTorLibrary assembly version, and then
 * for labels reading zero connections and 0 FPS. It then opens a TCP connection to port 20555 and
 * waits for the count to reach one. Next it sends a Setup message and expects an Ok reply, and it
 * repeats Capture requests until a nonzero FPS line appears. Finally it sends SIGINT and expects
 * exit code 0 within ten seconds.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace solteTor.Tests
{
    /// <summary>
    /// The Mac edition started as its users start it (on the AppKit and macOS stand-ins, under Xvfb),
    /// read through what the stand-in prints: the window's title and each label's new text.
    /// </summary>
    public class MainWindowTests
    {
        readonly BlockingCollection<string> lines = new BlockingCollection<string>();

        void WaitFor(string pattern, Action meanwhile = null)
        {
            var deadline = DateTime.Now.AddSeconds(20);
            string line;
            do
            {
                meanwhile?.Invoke();
                // TryTake waits up to 100 ms, so the assertion fails only when no line arrived and
                // the deadline has passed. Lines that don't match are taken and discarded.
                Assert.True(lines.TryTake(out line, 100) || DateTime.Now < deadline, "no line matched " + pattern);
            } while (line == null || !Regex.IsMatch(line, pattern));
        }

        static void Send(NetworkStream stream, string name, string data = "")
        {
            // Each message is the name, a space, the data length, CRLF and then the data, so
            // Send(stream, "Capture") writes "Capture 0\r\n".
            var bytes = Encoding.ASCII.GetBytes(name + " " + data.Length + "\r\n" + data);
            stream.Write(bytes, 0, bytes.Length);
        }

        static string Reply(NetworkStream stream)
        {
            var header = new StringBuilder();
            for (int b; (b = stream.ReadByte()) != '\n';)
                if (b != '\r') header.Append((char)b);
            var parts = header.ToString().Split(' ');
            var length = int.Parse(parts[parts.Length - 1]);
            // The body is read into a scratch buffer and thrown away, and only the header is
            // returned. For "Ok Setup Successful 0" the last field is 0, so nothing more is read.
            for (var read = 0; read < length; read += stream.Read(new byte[length], 0, length - read)) { }
            return header.ToString();
        }

        [Fact]
        public void Labels_show_connections_and_frames_until_interrupted()
        {
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "solteTor.exe") + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = dir
            };
            using (var app = Process.Start(start))
            {
                app.OutputDataReceived += (s, e) => { if (e.Data != null) lines.Add(e.Data); };
                app.BeginOutputReadLine();

                var version = typeof(dortaTorLibrary.DesktopCaptureServer).Assembly.GetName().Version;
                WaitFor("^calneRel Desktop Capture for NDI - " + Regex.Escape(version.ToString()) + "$");
                WaitFor(@"^Ready \(0 connections\)$");
                WaitFor("^0 FPS$");

                using (var client = new TcpClient("127.0.0.1", 20555))
                {
                    var stream = client.GetStream();
                    WaitFor(@"^Ready \(1 connections\)$");
                    Send(stream, "Setup", "<Setup><Window>0</Window><Rectangle><X>0</X><Y>0</Y><Width>32</Width><Height>32</Height></Rectangle><ShowCursor>false</ShowCursor><CompressionFormat>3</CompressionFormat></Setup>");
                    Assert.Equal("Ok Setup Successful 0", Reply(stream));
                    WaitFor("^[1-9][0-9]* FPS$", () => { Send(stream, "Capture"); Reply(stream); });
                }

                Process.Start("kill", "-INT " + app.Id).WaitForExit();
                Assert.True(app.WaitForExit(10000));
                Assert.Equal(0, app.ExitCode);
            }
            // If port 20555 were still held, Start would throw, so this checks that the exited
            // application released the port.
            var listener = new TcpListener(IPAddress.Any, 20555);
            listener.Start();
            listener.Stop();
        }
    }
}
