/*
 * Runs the serial device script as a child process and exposes the port it prints first and the
 * lines it logs later, and offers helpers that let tests drive Windows Forms. A reader thread
 * fills the log under a lock while Saw polls it; Dispose stops the script's whole process group.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace Bootloader.Tests
{
    /// <summary>
    /// A device stand-in on the serial line stand-in (stubs/serial/line.sh). Saw waits for a line
    /// that the stand-in printed.
    /// </summary>
    public sealed class Line : IDisposable
    {
        public readonly string Port;
        private readonly List<string> log = new List<string>();
        private readonly Process process;

        public Line(string arguments)
        {
            string root = Path.GetDirectoryName(typeof(Line).Assembly.Location);
            while (!Directory.Exists(Path.Combine(root, "stubs")))
                root = Path.GetDirectoryName(root);
            // setsid puts the script in a process group of its own, which Dispose signals as a
            // whole.
            process = Process.Start(new ProcessStartInfo("setsid", "bash stubs/serial/line.sh " + arguments)
            { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = root });
            // Blocks until the script prints its first line, then drops that line's first five
            // characters.
            Port = process.StandardOutput.ReadLine().Substring(5);
            new Thread(() =>
            {
                // Ends at the end of the output; as a background thread it never keeps the test
                // process alive.
                for (string l; (l = process.StandardOutput.ReadLine()) != null; )
                    lock (log) log.Add(l);
            }) { IsBackground = true }.Start();
        }

        public string Saw(string start)
        {
            string seen = null;
            // At most 60 checks 50 ms apart, about 3 s; any earlier line counts, and null means no
            // line started with the prefix.
            for (int i = 0; i < 60 && seen == null; i++, Thread.Sleep(50))
                lock (log)
                    seen = log.FirstOrDefault(l => l.StartsWith(start));
            return seen;
        }

        public void Dispose()
        {
            Process.Start("kill", "-TERM -- -" + process.Id).WaitForExit();
            process.WaitForExit();
        }

        /// <summary>Closes the next modal window that opens and returns it.</summary>
        public static Form CloseNextDialog(Action open)
        {
            Form dialog = null;
            // A Windows Forms timer ticks on this thread only while messages are pumped, by a
            // modal loop or by DoEvents inside open; without that, null is returned.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
                if (dialog != null)
                {
                    timer.Stop();
                    dialog.Close();
                }
            };
            timer.Start();
            open();
            timer.Dispose();
            return dialog;
        }

        /// <summary>Reads or sets a private field, or calls a private method, as the form's own code does.</summary>
        public static T Get<T>(object o, string field) =>
            (T)o.GetType().GetField(field, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(o);

        /// <summary>
        /// Only non-public instance methods are found; Invoke wraps an exception thrown by the
        /// method in a TargetInvocationException.
        /// </summary>
        public static object Call(object o, string method, params object[] args) =>
            o.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(o, args);

        public static void Click(object o, string handler) => Call(o, handler, null, EventArgs.Empty);
    }
}
