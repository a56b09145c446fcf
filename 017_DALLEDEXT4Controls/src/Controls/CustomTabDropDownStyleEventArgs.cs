/*
 * Event data that pairs a tab with the colours for its drop-down; every field is public and
 * writable, and FontColor starts empty.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Controls.Controls
{
    public class CustomTabDropDownStyleEventArgs : EventArgs
    {
        public Color BackColor;

        public Color FontColor;

        public TabItem Tab;

        public bool Handled;

        internal CustomTabDropDownStyleEventArgs(TabItem tab, Color backcolor)
        {
            BackColor = backcolor;
            Tab = tab;
        }
    }
}
