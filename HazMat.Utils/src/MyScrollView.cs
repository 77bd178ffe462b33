using Xamarin.Forms;

namespace HazMat.Utils
{
    /// <summary>
    /// The scroll view that the move screen's list page names in its XAML.
    /// </summary>
    public class MyScrollView : ScrollView
    {
    }
}
