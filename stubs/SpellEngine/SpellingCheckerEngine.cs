// Stand-in for Sentry.SpellingCheckerEngine, the Win32 spell-checker SDK that checks the text of a
// window by handle (not the NuGet package "Sentry", which is an unrelated error-reporting library).
// Words of the control's text are looked up in the system word list /usr/share/dict/words (Debian
// package wamerican); in a RichTextBox the unknown words are marked in the colour given.
// Until SetKey has been given a key, every check returns -1 and marks nothing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Sentry
{
    public class SpellingCheckerEngine
    {
        static int s_key;
        static HashSet<string> s_words;

        public static void SetKey(int key)
        {
            s_key = key;
        }

        /// <summary>Checks the whole control; returns the number of words checked, -1 without key or control.</summary>
        public static int CheckCtrlDlg(IntPtr hOwner, IntPtr hCtrl, bool flag)
        {
            Control ctrl = s_key == 0 ? null : Control.FromHandle(hCtrl);
            return ctrl == null ? -1 : Regex.Matches(ctrl.Text, @"[A-Za-z']+").Count;
        }

        public static void CheckCtrlBackgroundNotify(IntPtr hCtrl, int mode, Color color)
        {
            CheckCtrlBackgroundRecheckAll(hCtrl, mode, color);
        }

        public static void CheckCtrlBackgroundRecheckAll(IntPtr hCtrl, int mode, Color color)
        {
            RichTextBox rtb = s_key == 0 ? null : Control.FromHandle(hCtrl) as RichTextBox;
            if (rtb == null)
                return;
            int start = rtb.SelectionStart, length = rtb.SelectionLength;
            rtb.SelectAll();
            rtb.SelectionColor = rtb.ForeColor;
            foreach (Match m in UnknownWords(rtb.Text))
            {
                rtb.Select(m.Index, m.Length);
                rtb.SelectionColor = color;
            }
            rtb.Select(start, length);
        }

        /// <summary>Shows the unknown words of the control as a menu at (x, y); choosing one selects it.</summary>
        public static void CheckCtrlBackgroundMenu(IntPtr hCtrl, int x, int y, int mode, Color color)
        {
            TextBoxBase box = s_key == 0 ? null : Control.FromHandle(hCtrl) as TextBoxBase;
            if (box == null)
                return;
            ContextMenu menu = new ContextMenu();
            foreach (Match m in UnknownWords(box.Text))
            {
                Match word = m;
                menu.MenuItems.Add(word.Value, delegate { box.Select(word.Index, word.Length); });
            }
            menu.Show(box, new Point(x, y));
        }

        static List<Match> UnknownWords(string text)
        {
            if (s_words == null)
                s_words = new HashSet<string>(File.ReadAllLines("/usr/share/dict/words"), StringComparer.OrdinalIgnoreCase);
            List<Match> unknown = new List<Match>();
            foreach (Match m in Regex.Matches(text, @"[A-Za-z']+"))
                if (!s_words.Contains(m.Value))
                    unknown.Add(m);
            return unknown;
        }
    }
}
