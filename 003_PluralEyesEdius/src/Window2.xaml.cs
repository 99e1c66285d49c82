using System.Windows;

namespace PluralEyesEdius
{
    /// <summary>
    /// The About window: the program's name and version.
    /// </summary>
    public partial class Window2 : Window
    {
        public Window2()
        {
            InitializeComponent();
            this.labelVersion.Content = "Version " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }
    }
}
