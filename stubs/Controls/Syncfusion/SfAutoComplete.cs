// Plain stand-in for Syncfusion's SfAutoComplete view (Syncfusion.SfAutoComplete.XForms, not served
// by any registry), written for this project: a ChoiceBox, a text box whose typed text filters
// DataSource by DisplayMemberPath. Its SelectionChanged hands the Forms SelectionChangedEventArgs,
// the type that the name resolves to in the app's files (they use both namespaces).
namespace Syncfusion.SfAutoComplete.XForms
{
    public class SfAutoComplete : Stubs.Controls.ChoiceBox
    {
    }
}
