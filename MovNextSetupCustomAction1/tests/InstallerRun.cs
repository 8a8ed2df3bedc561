/*
 * Runs one custom action method under the Windows Installer stub with NAME=VALUE properties and
 * turns the lines it prints into a result object. RunWithRegistry starts mono on
 * WindowsInstaller.exe with a given Mono registry folder and collects stdout and stderr into one
 * buffer. Until the process exits, it closes ATTENTION windows on the X display every 300 ms, for
 * up to 90 seconds. Afterwards it parses the Property:, DoAction: and Result: lines into
 * Properties, Actions and Result. Run does the same with a fresh, empty registry folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;

namespace MovNextSetupCustomAction1.Tests
{
    // Runs a custom action as the installer does: through the Windows Installer stand-in (a mono
    // process, copied beside the tests) and the real DTF. Message boxes titled ATTENTION that the
    // action shows on the Xvfb display are closed and counted.
    public sealed class InstallerRun
    {
        /// <summary>
        /// Stays -1 when the output holds no Result: line.
        /// </summary>
        public int Result = -1;                 // the action's result code: 0 success, 1603 failure
        public string Output;                   // everything the stand-in printed
        /// <summary>
        /// Filled from Property: lines only. A name that was not printed is absent, and indexing it
        /// throws KeyNotFoundException.
        /// </summary>
        public readonly Dictionary<string, string> Properties = new Dictionary<string, string>();
        /// <summary>
        /// Action names from DoAction: lines, in printed order.
        /// </summary>
        public readonly List<string> Actions = new List<string>();
        public int BoxesClosed;                 // message boxes closed by the test

        public static InstallerRun Run(string method, params string[] props)
        {
            string registry = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(registry);
            return RunWithRegistry(registry, method, props);
        }

        public static InstallerRun RunWithRegistry(string registryPath, string method, params string[] props)
        {
            var psi = new ProcessStartInfo("mono") { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            // Every argument is quoted, with its backslashes and quotes escaped, so values holding
            // backslashes, quotes or spaces stay one argument each.
            psi.Arguments = Quote(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WindowsInstaller.exe")) + " " + Quote(method);
            foreach (string p in props)
                psi.Arguments += " " + Quote(p);
            // Mono reads its emulated registry from this folder; PopulateSqlServerComboTests
            // supplies installed instances this way.
            psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = registryPath;

            var run = new InstallerRun();
            var output = new System.Text.StringBuilder();
            var boxes = new HashSet<long>();
            using (var proc = new Process { StartInfo = psi })
            {
                // Both streams feed one buffer under a lock, because the two handlers can run on
                // different threads. The null Data that marks the end of a stream is skipped.
                DataReceivedEventHandler add = (s, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
                proc.OutputDataReceived += add;
                proc.ErrorDataReceived += add;
                proc.Start();
                proc.BeginOutputReadLine();
                proc.BeginErrorReadLine();
                var until = DateTime.Now.AddSeconds(90);
                // Closes ATTENTION boxes between 300 ms waits. After 90 s the process is killed,
                // and the output gathered so far goes into the TimeoutException.
                while (!proc.WaitForExit(300))
                {
                    if (DateTime.Now > until)
                    {
                        proc.Kill();
                        throw new TimeoutException("stand-in installer did not end:\n" + output);
                    }
                    CloseWindows("ATTENTION", boxes);
                }
                // After a timed wait returns true, this parameterless wait also waits for the
                // asynchronous output handlers to finish. That way the buffer is complete before
                // it is parsed.
                proc.WaitForExit();
            }
            run.BoxesClosed = boxes.Count;

            run.Output = output.ToString();
            // Lines are split on \n and any trailing \r is trimmed, so both line endings parse.
            foreach (string line in run.Output.Split('\n'))
            {
                string l = line.TrimEnd('\r');
                if (l.StartsWith("Property: "))
                {
                    int eq = l.IndexOf('=');
                    // Substring(10) skips "Property: ", and the name ends at the first =, so a
                    // value may contain = but a name may not. Example: for "Property:
                    // SQL_INFORMATION=1", eq is 25, so the entry is SQL_INFORMATION with the value
                    // 1.
                    run.Properties[l.Substring(10, eq - 10)] = l.Substring(eq + 1);
                }
                else if (l.StartsWith("DoAction: "))
                    run.Actions.Add(l.Substring(10));
                else if (l.StartsWith("Result: "))
                    run.Result = int.Parse(l.Substring(8));
            }
            return run;
        }

        static string Quote(string s)
        {
            // Backslashes are doubled before quotes are escaped. In the other order, the backslash
            // added before each quote would itself be doubled.
            return "\"" + s.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }

        // Sends WM_DELETE_WINDOW, as a window manager's close button does, to each top-level
        // window with this title on $DISPLAY.
        static void CloseWindows(string title, HashSet<long> closed)
        {
            XSetErrorHandler(ignoreErrors);     // a window may go away while it is looked at
            IntPtr display = XOpenDisplay(null);
            // With no reachable display ($DISPLAY unset or no X server), this poll closes nothing
            // and returns.
            if (display == IntPtr.Zero)
                return;
            try
            {
                IntPtr root, parent, children;
                uint count;
                // Only direct children of the root window are looked at. children is an array of
                // count window ids, freed after the loop.
                XQueryTree(display, XDefaultRootWindow(display), out root, out parent, out children, out count);
                for (int i = 0; i < count; i++)
                {
                    IntPtr w = Marshal.ReadIntPtr(children, i * IntPtr.Size), name;
                    // XFetchName returns 0 when the window has no name, and then there is nothing
                    // to free.
                    if (XFetchName(display, w, out name) == 0)
                        continue;
                    bool match = Marshal.PtrToStringAnsi(name) == title;
                    XFree(name);
                    // Add returns false for a window that was already sent a close request. So
                    // each window gets one request and is counted once, even if it stays open
                    // across polls.
                    if (!match || !closed.Add((long)w))
                        continue;
                    // The XEvent union is laid out as 24 longs, assuming 64-bit longs. type is at
                    // 0, then serial, send_event and display, so window is at 4, message_type at
                    // 5, format at 6 and data.l[0] at 7.
                    var ev = new long[24];
                    ev[0] = 33;                                                // ClientMessage
                    ev[4] = (long)w;                                           // window
                    ev[5] = (long)XInternAtom(display, "WM_PROTOCOLS", false); // message_type
                    ev[6] = 32;                                                // format
                    ev[7] = (long)XInternAtom(display, "WM_DELETE_WINDOW", false);
                    // An event mask of 0 delivers the event to the client that created the window,
                    // which is the client that handles WM_DELETE_WINDOW.
                    XSendEvent(display, w, false, 0, ev);
                }
                if (children != IntPtr.Zero)
                    XFree(children);
                // Flushes the events and waits until the server has processed them. Errors for
                // windows that vanished in the meantime therefore arrive while the ignoring
                // handler is installed.
                XSync(display, false);
            }
            finally { XCloseDisplay(display); }
        }

        delegate int XErrorHandler(IntPtr display, IntPtr error);
        /// <summary>
        /// Kept in a static field so the delegate handed to Xlib is never collected. Returning 0
        /// replaces Xlib's default handler, which exits the process on an error.
        /// </summary>
        static readonly XErrorHandler ignoreErrors = (d, e) => 0;
        [DllImport("libX11.so.6")] static extern IntPtr XSetErrorHandler(XErrorHandler handler);

        [DllImport("libX11.so.6")] static extern IntPtr XOpenDisplay(string name);
        [DllImport("libX11.so.6")] static extern int XCloseDisplay(IntPtr display);
        [DllImport("libX11.so.6")] static extern IntPtr XDefaultRootWindow(IntPtr display);
        [DllImport("libX11.so.6")] static extern int XQueryTree(IntPtr display, IntPtr w, out IntPtr root, out IntPtr parent, out IntPtr children, out uint count);
        [DllImport("libX11.so.6")] static extern int XFetchName(IntPtr display, IntPtr w, out IntPtr name);
        [DllImport("libX11.so.6")] static extern int XFree(IntPtr data);
        [DllImport("libX11.so.6")] static extern IntPtr XInternAtom(IntPtr display, string name, bool onlyIfExists);
        [DllImport("libX11.so.6")] static extern int XSendEvent(IntPtr display, IntPtr w, bool propagate, long mask, long[] ev);
        [DllImport("libX11.so.6")] static extern int XSync(IntPtr display, bool discard);
    }
}
