using System.Windows;

namespace NFSE
{
    /// <summary>The progress window: the controllers write their steps into lblStatus.</summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}
