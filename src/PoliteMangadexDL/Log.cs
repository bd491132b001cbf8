/*
 * Sends each log message to up to three sinks: a text file, the console and a RichTextBox, each
 * switched on separately through the shared RTLog instance. The static Log class forwards every
 * call to that one instance, so setting it up once applies to the whole program. A message is
 * first formatted and timestamped, then written to the file, then to the console with a level
 * prefix, and finally to the box in a level colour on the UI thread.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace PoliteMangadexDL
{
    public static class Log
    {
        /// <summary>
        /// Because every static Append call lands on this object, setRTB, setFile and setConsole
        /// must be called on it for output to appear.
        /// </summary>
        public static RTLog log = new RTLog();

        // send a formatted log message with level
        //      Log.Append(RTLog.eLevel.WARNING, "the WARNING message: {0}, {1}, {2}", p0, p1, p2);
        public static void Append(RTLog.eLevel lvl, string format, params object[] parm)
        {
            log.Append(lvl, format, parm);
        }
    }

    public class RTLog
    {
        RichTextBox _rtb;
        string _fileName;
        bool _console;

        string _timeStampFmt = null;


        public RTLog()
        {
        }

        public void setRTB(RichTextBox rtb, string timeStampFmt = null)
        {
            // set up RichTextBox to send output to with optional timestamp format
            // set to NULL to disable
            _rtb = rtb;
            _timeStampFmt = timeStampFmt;

            rtb.PreviewKeyDown += Rtb_PreviewKeyDown;
        }

        public RichTextBox getRTB()
        {
            return _rtb;
        }

        private void Rtb_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            if (e.KeyData == (Keys.C | Keys.Control))
            {
                CopyToClipboard();
                e.IsInputKey = false;
            }
        }

        public bool CopyToClipboard()
        {
            // both Formatted and Unformatted

            if (_rtb == null)
                return false;

            {
                DataObject dataObject = new DataObject();
                dataObject.SetData(DataFormats.Rtf, true, _rtb.SelectedRtf);
                dataObject.SetData(DataFormats.UnicodeText, true, _rtb.Text);

                // Passing true keeps the data on the clipboard after the program exits.
                Clipboard.SetDataObject(dataObject, true);
            }
            return true;
        }

        public void setConsole(bool on)
        {
            _console = on;
        }

        public void setFile(string fileName)
        {
            // null to disable
            _fileName = fileName;
        }

        public enum eLevel { OK, NORMAL, WARNING, ERROR };

        // send formatted string
        //      log.Append(RTLog.eLevel.WARNING, "the WARNING message: {0}, {1}, {2}", p0, p1, p2);
        public void Append(eLevel lvl, string msg, params object[] parm)
        {
            // A call with no arguments still passes an empty array rather than null, so
            // String.Format always runs and any literal brace in msg must be doubled.
            if (parm != null)
                msg = String.Format(msg, parm);

            // No separator is added, so a format such as "HH:mm:ss " gives "12:00:05 Started".
            if (_timeStampFmt != null)
                msg = DateTime.Now.ToString(_timeStampFmt) + msg;

            // The string overload is chosen over the params one, so this writes without formatting
            // again.
            Append(lvl, msg);
        }

        private void AppendToRtb(string pfx, string text, Color color)
        {
            // An empty selection at the end makes the colour apply only to the text appended next.
            _rtb.Select(_rtb.TextLength, 0);
            _rtb.SelectionColor = color;
            _rtb.AppendText(pfx + " " +  text + "\r\n");
            _rtb.ScrollToCaret();
            _rtb.Refresh();
        }


        // send un-formatted string
        //      log.Append(RTLog.eLevel.WARNING, "my warning message");
        public void Append(eLevel lvl, string text)
        {
            string pfx;
            Color color;

            // write to file
            if (_fileName != null)
                File.AppendAllText(_fileName, text + Environment.NewLine);

            // write to console
            if (_console)
            {
                // On the console WARNING shares the blank prefix with NORMAL, so only the box's
                // colour tells them apart.
                switch (lvl)
                {
                    case eLevel.OK: pfx = "-"; break;
                    case eLevel.NORMAL: pfx = " "; break;
                    case eLevel.WARNING: pfx = " "; break;
                    case eLevel.ERROR: pfx = "*"; break;
                    default: pfx = "*"; break;
                }
                Console.WriteLine("{0} {1}", pfx, text);
            }

            // write to RichTextBox
            switch (lvl)
            {
                case eLevel.OK: pfx = "-"; color = Color.LightGreen; break;
                case eLevel.NORMAL: pfx = " "; color = Color.White; break;
                case eLevel.WARNING: pfx = " "; color = Color.Orange; break;
                case eLevel.ERROR: pfx = "*"; color = Color.Red; break;
                default: pfx = " "; color = Color.White; break;
            }

            if (_rtb != null)
            {
                // Invoke waits for the UI thread, so a background caller blocks until the line is
                // drawn.
                Global.InvokeIfRequired(_rtb, () => AppendToRtb(pfx, text, color));
            }
        }
    }
}
