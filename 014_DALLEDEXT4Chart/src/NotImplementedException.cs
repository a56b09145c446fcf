/*
 * A message-only ApplicationException, distinct from System.NotImplementedException despite
 * sharing its name.
 */
using System;

namespace DALLEDEX.T4Chart {
    public class NotImplementedException : ApplicationException {
        public NotImplementedException(string message) : base(message) { }
    }
}
