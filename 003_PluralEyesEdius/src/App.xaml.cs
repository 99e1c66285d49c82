using System.Windows;

namespace PluralEyesEdius
{
    /// <summary>
    /// The program: it opens Window1, which loads the file named after /FCPXML on the command line.
    /// </summary>
    public partial class App : Application
    {
    }
}
