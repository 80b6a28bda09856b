using System.Windows.Forms;

namespace VSBridgeProjectWizard
{
    /// <summary>
    /// The first step: says what the wizard asks for.
    /// </summary>
    public partial class OverViewPanel : UserControl, IWizardPanel
    {
        public OverViewPanel()
        {
            InitializeComponent();
        }

        #region IWizardPanel Members

        public UserInputForm UserInputForm { get; set; }

        public bool ValidateInputData()
        {
            return true;
        }

        #endregion
    }
}
