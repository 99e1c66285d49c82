namespace Utils
{
    using System;
    using System.Diagnostics;
    using System.Windows;

    public static class Web
    {
        /// <summary>
        /// Opens site/page in the web browser, or says why it could not.
        /// </summary>
        public static void ShowWebPage(string site, string page)
        {
            string url = site + "/" + page;
            try
            {
                Process.Start(url);
            }
            catch (Exception ex)
            {
                MessageBox.Show("The page " + url + " could not be opened.\n" + ex.Message, "PluralEyes for EDIUS", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
