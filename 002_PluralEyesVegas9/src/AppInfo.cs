namespace PluralEyesVegas9
{
    using System;

    /// <summary>
    /// The plug-in's version, from its assembly version: major.minor.build, and the revision as the
    /// build number that the update feed is compared with.
    /// </summary>
    public static class AppInfo
    {
        private static readonly Version _version = typeof(AppInfo).Assembly.GetName().Version;

        public static int Build
        {
            get { return _version.Revision; }
        }

        public static string Version()
        {
            return string.Format("{0}.{1}.{2:00} (build {3:0000})", _version.Major, _version.Minor, _version.Build, Build);
        }
    }
}
