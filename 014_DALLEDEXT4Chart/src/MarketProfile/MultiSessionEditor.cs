/*
 * A borderless text box that converts text to a MultiSession and back. GetEditorValue parses
 * '+'-separated parts, and SetEditorValue writes sessions joined by " + ", so its own text reads
 * back as the same sessions.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// Edits the profile's sessions as text: sessions such as "08:30-15:15", separated by '+'
    /// (an empty text: the whole trade date).
    /// </summary>
    internal class MultiSessionEditor : IGridEditor
    {
        private readonly TextBox mTextBox = new TextBox { BorderStyle = BorderStyle.None };

        public Control Control { get { return mTextBox; } }

        public object GetEditorValue()
        {
            var parts = new List<SessionTimeRange>();
            // "08:30-15:15 + 18:00-20:00" gives two trimmed parts. Empty pieces from a doubled '+'
            // are dropped, and so are parts whose SessionTimeRange is empty; if none are left, the
            // result is MultiSession.Empty.
            foreach (string s in mTextBox.Text.Split(new[] { '+' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var range = new SessionTimeRange(s.Trim());
                if (!range.IsEmpty) parts.Add(range);
            }
            return parts.Count == 0 ? MultiSession.Empty : new MultiSession(parts.ToArray());
        }

        public void SetEditorValue(object val)
        {
            var sessions = val as MultiSession;
            var texts = new List<string>();
            // A null value, a value that is not a MultiSession, and an empty MultiSession all
            // leave the box blank.
            if (sessions != null && !sessions.IsEmpty)
                foreach (SessionTimeRange s in sessions)
                    texts.Add(s.ToString());
            mTextBox.Text = string.Join(" + ", texts);
        }
    }
}
