using System.Windows.Controls;

namespace FatturaElettronicaViewer.Controls
{
    /// <summary>
    /// Part of MainWindow; it binds the MainWindowVM it inherits as DataContext.
    /// </summary>
    public partial class UtentiPanel : UserControl
    {
        public UtentiPanel()
        {
            InitializeComponent();
        }
    }
}
