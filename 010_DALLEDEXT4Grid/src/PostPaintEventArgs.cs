/*
 * Passes a Graphics object and a tag to post-paint handlers; both are fixed at construction.
 */
using System;

namespace DALLEDEX.T4Grid;

public class PostPaintEventArgs : EventArgs
{
    internal PostPaintEventArgs(System.Drawing.Graphics g, object tag)
    {
        Graphics = g;
        Tag = tag;
    }

    public object Tag { get; private set; }

    public System.Drawing.Graphics Graphics { get; private set; }
}
