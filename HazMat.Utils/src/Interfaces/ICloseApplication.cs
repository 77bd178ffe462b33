/*
 * Contract for a platform service that closes the running application.
 */
namespace HazMat.Utils.Interfaces
{
    public interface ICloseApplication
    {
        void closeApplication();
    }
}
