// Plain stand-in for the Plugin.Media package (Xam.Plugin.Media, not served by any registry),
// written for this project: this machine has no camera, so none is available and no photo can be
// taken.
using System.Threading.Tasks;
using Plugin.Media.Abstractions;

namespace Plugin.Media
{
    public static class CrossMedia
    {
        public static IMedia Current { get; } = new NoCameraMedia();
    }

    class NoCameraMedia : IMedia
    {
        public bool IsCameraAvailable => false;

        public bool IsTakePhotoSupported => false;

        public Task<bool> Initialize()
        {
            return Task.FromResult(true);
        }
    }
}

namespace Plugin.Media.Abstractions
{
    public interface IMedia
    {
        bool IsCameraAvailable { get; }

        bool IsTakePhotoSupported { get; }

        Task<bool> Initialize();
    }
}
