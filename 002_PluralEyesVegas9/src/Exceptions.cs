namespace PluralEyesVegas9
{
    using System;

    /// <summary>
    /// An error whose message is shown to the user as it is.
    /// </summary>
    public class MyException : Exception
    {
        public MyException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// The user cancelled: the command ends with the "Cancelled" notice and its undo block cancelled.
    /// </summary>
    public class CancelException : Exception
    {
    }

    public class SkipHydra2Exception : Exception
    {
    }
}
