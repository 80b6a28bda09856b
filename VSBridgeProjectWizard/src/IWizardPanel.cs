/*
 * Contract for wizard panels that validate input and share a UserInputForm.
 */
namespace VSBridgeProjectWizard
{
    public interface IWizardPanel
    {
        bool ValidateInputData();

        UserInputForm UserInputForm { get; set; }
    }
}
