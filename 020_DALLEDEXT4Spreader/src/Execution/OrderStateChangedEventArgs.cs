/*
 * Carries a spreader order's new state and a message to event handlers. Private setters mean both
 * stay as the constructor set them.
 */
using System;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader.Execution
{

    internal class OrderStateChangedEventArgs : EventArgs
    {

        public SpreaderOrderState State { get; private set; }
        public string Message { get; private set; }

        public OrderStateChangedEventArgs(SpreaderOrderState newstate, string message)
        {
            State = newstate;
            Message = message;
        }

    }
}
