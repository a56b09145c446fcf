/*
 * Pairs a display description with a handler and pre-built event arguments so a layout choice can
 * be triggered later. Callers show Description, read DisplayMode internally, then call Activate,
 * which hands the stored arguments to the handler.
 */
using System;

namespace DALLEDEX.T4Controls.SpreadMatrix {
    public class MatrixLayoutOption {
        private string mDescription;
        private EventHandler<MatrixLayoutOptionEventArgs> mCallback;
        private MatrixLayoutOptionEventArgs mArgs;

        internal MatrixLayoutOption(string description, EventHandler<MatrixLayoutOptionEventArgs> callback,
                                    MatrixLayoutOptionEventArgs e) {
            mDescription = description;
            mCallback = callback;
            mArgs = e; // Record the event arguments for later use.
        }

        public string Description {
            get { return mDescription; }
        }

        internal DisplayMode DisplayMode {
            get { return mArgs.DisplayMode; }
        }

        public void Activate() {
            // With no callback, Activate does nothing.
            if (mCallback != null) {
                try {
                    mCallback(this, mArgs); // Invoke the event handler.
                } catch (Exception ex) {
                    Tracing.ErrorTrace(
                        "MatrixLayoutOption.Activate(), [{0}], Event handler raised an unhandled exception: {1}",
                        mDescription, ex);
                }
            }
        }
    }
}
