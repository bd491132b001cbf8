using System;
using System.Windows.Forms;

namespace PoliteMangadexDL
{
    /// <summary>
    /// Process-wide state. dbFile should be set before a Settings is built if the default save
    /// folder is meant to sit next to the database.
    /// </summary>
    public static class Global
    {
        public static Settings settings;        // the global settings object
        public static string dbFile;            // the database file being used by Global.settings

        // code to run on the UI thread from a background thread
        //      form.InvokeIfRequired(() => label.Text = "hello label!");
        public static void InvokeIfRequired(this Control control, MethodInvoker action)
        {
            // Invoke blocks the background caller until the UI thread has run the action, so its
            // effect is visible once this returns.
            if (control.InvokeRequired)
            {
                control.Invoke(action);
            }
            else
            {
                // Already on the UI thread, so the action runs inline instead of being queued
                // behind the current message.
                action();
            }
        }

        // some useful stuff
        public static char[] commaChar = { ',' };
        public static char[] equalChar = { '=' };
        public static char[] periodChar = { '.' };
        public static char[] dquoteChar = { '\"' };
        public static char[] squoteChar = { '\'' };
        public static char[] fslashChar = { '/' };
        public static char[] semiChar = { ';' };
        public static char[] colonChar = { ':' };
        public static char[] clrfChar = { '\r', '\n' };

        public static DateTime NoTime = new DateTime(1999, 1, 1);   // the minimum date/time in SQLite

        public static string UNKNOWN = "<unknown>";     // string used for unknown
    }
}
