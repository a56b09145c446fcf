/*
 * Flags selecting net change, percent net change, or Both, which equals their OR; the other names
 * are aliases.
 */
using System;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    [Flags]
    enum NetChangeType
    {
        None = 0x00,
        NetChange = 0x01,
        PctNetChange = 0x02,
        Both = 0x03,
        Rise_Fall = NetChange,
        Percent = PctNetChange,
        PercentNetChange = PctNetChange
    }
}
