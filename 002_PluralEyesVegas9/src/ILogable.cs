namespace PluralEyesVegas9
{
    /// <summary>
    /// Where the dialogs write to the run's log file.
    /// </summary>
    public interface ILogable
    {
        void LogStringB(string msg);
        void LogStringWithTimestamp(string msg);
    }
}
