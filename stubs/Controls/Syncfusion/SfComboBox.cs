// Plain stand-in for Syncfusion's SfComboBox view (Syncfusion.SfComboBox.XForms, not served by any
// registry), written for this project: a ChoiceBox, a text box whose typed text filters DataSource
// by DisplayMemberPath, that also keeps the DisplayStyle the app sets (nothing is drawn here).
using Xamarin.Forms;

namespace Syncfusion.SfComboBox.XForms
{
    public class SfComboBox : Stubs.Controls.ChoiceBox
    {
        public static readonly BindableProperty DisplayStyleProperty = BindableProperty.Create(nameof(DisplayStyle), typeof(ComboBoxStyle), typeof(SfComboBox), ComboBoxStyle.Default);

        public ComboBoxStyle DisplayStyle
        {
            get { return (ComboBoxStyle)GetValue(DisplayStyleProperty); }
            set { SetValue(DisplayStyleProperty, value); }
        }
    }

    /// <summary>How the box shows the suggestions that match the typed text.</summary>
    public enum ComboBoxStyle
    {
        Default,
        HighlightedText
    }
}
