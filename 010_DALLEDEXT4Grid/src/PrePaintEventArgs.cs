/*
 * Gives pre-paint handlers a settable Tag that starts out null.
 */
using System;

namespace DALLEDEX.T4Grid;

public class PrePaintEventArgs : EventArgs
{
    private object mTag = null;

    internal PrePaintEventArgs()
    {
    }

    public object Tag
    {
        get => mTag;
        set => mTag = value;
    }
}
