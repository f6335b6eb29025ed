using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace TestSupport
{
    /// <summary>
    /// Drives a form as a person would: calls its handlers, pumps its messages, and closes every
    /// modal box that opens meanwhile, keeping the texts it showed.
    /// </summary>
    public static class FormDriver
    {
        public static readonly List<string> Dialogs = new List<string>();
        /// <summary>When set, handles a modal form of the program instead of closing it.</summary>
        public static Func<Form, bool> OnModal;
        static Timer closer;

        static void CloseModals(object sender, EventArgs e)
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
            {
                if (OnModal != null && OnModal(f))
                    continue;
                Dialogs.Add(f.Text + "|" + string.Join("|", AllTexts(f)) + "|" + MessageOf(f));
                f.DialogResult = DialogResult.Cancel;
                f.Close();
            }
        }

        // Mono's message box keeps its message in a field, not in a control.
        static string MessageOf(Form f)
        {
            FieldInfo field = f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
            return field == null ? "" : (string)field.GetValue(f);
        }

        static IEnumerable<string> AllTexts(Control c)
        {
            foreach (Control child in c.Controls)
            {
                yield return child.Text;
                foreach (string t in AllTexts(child))
                    yield return t;
            }
        }

        public static void Start()
        {
            Dialogs.Clear();
            OnModal = null;
            if (closer == null)
            {
                closer = new Timer { Interval = 100 };
                closer.Tick += CloseModals;
            }
            closer.Start();
        }

        public static void PumpUntil(Func<bool> done, int seconds = 30)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (!done())
            {
                if (DateTime.Now > end)
                    throw new TimeoutException("The form did not get there in time.");
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
        }

        public static void Pump(int ms = 300)
        {
            DateTime end = DateTime.Now.AddMilliseconds(ms);
            PumpUntil(() => DateTime.Now > end);
        }

        public static object Call(object target, string method, params object[] args)
        {
            MethodInfo m = target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
            return m.Invoke(target, args);
        }

        public static T Get<T>(object target, string field)
        {
            return (T)target.GetType().GetField(field, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(target);
        }

        public static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "apt-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>A fresh copy of the sample printers, used by the printer stand-in.</summary>
        public static string NewPrinters()
        {
            string dir = NewFolder();
            foreach (string f in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "printers")))
                File.Copy(f, Path.Combine(dir, Path.GetFileName(f)));
            Environment.SetEnvironmentVariable("BLACKICE_PRINTERS", dir);
            return dir;
        }

        /// <summary>Puts a recording xdg-open first on PATH; returns the file that receives what it was asked to open.</summary>
        public static string RecordingOpener()
        {
            string dir = NewFolder(), record = Path.Combine(dir, "opened.txt");
            File.WriteAllText(Path.Combine(dir, "xdg-open"), "#!/bin/sh\nprintf '%s' \"$1\" > '" + record + ".tmp' && mv '" + record + ".tmp' '" + record + "'\n");
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("chmod", "+x xdg-open") { WorkingDirectory = dir, UseShellExecute = false }).WaitForExit();
            Environment.SetEnvironmentVariable("PATH", dir + ":" + Environment.GetEnvironmentVariable("PATH"));
            return record;
        }

        /// <summary>What the recording xdg-open was asked to open.</summary>
        public static string Opened(string record)
        {
            PumpUntil(() => File.Exists(record), 10);
            return File.ReadAllText(record);
        }
    }
}
