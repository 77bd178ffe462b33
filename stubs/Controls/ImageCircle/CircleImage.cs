// Plain stand-in for the ImageCircle.Forms.Plugin package's CircleImage view (not served by any
// registry), written for this project: an ordinary Image, since nothing is drawn here.
using Xamarin.Forms;

namespace ImageCircle.Forms.Plugin.Abstractions
{
    public class CircleImage : Image
    {
    }
}
