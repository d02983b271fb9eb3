using System;

namespace AOConvert
{
    /// <summary>
    /// Thrown from OnRowUpdated when the user confirms Cancel. The copy loops recognise it by its
    /// message, "Cancel Pressed".
    /// </summary>
    public class CancelException : Exception
    {
        public CancelException(string message) : base(message)
        {
        }
    }
}
