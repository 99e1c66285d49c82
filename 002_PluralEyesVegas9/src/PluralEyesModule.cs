namespace PluralEyesVegas9
{
    using System.Collections;
    using Sony.Vegas;

    /// <summary>
    /// The class the editor loads: it adds the sync command to the Tools menu.
    /// </summary>
    public class PluralEyesModule : ICustomCommandModule
    {
        private readonly SyncEventsModule _syncEventsModule = new SyncEventsModule();

        public void InitializeModule(Vegas vegas)
        {
            _syncEventsModule.SetVegas(vegas);
        }

        public ICollection GetCustomCommands()
        {
            return new CustomCommand[] { _syncEventsModule.SetHandler(_syncEventsModule._myToolCommand) };
        }
    }
}
