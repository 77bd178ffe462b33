/*
 * Declares how to read and set the current culture.
 */
using System.Globalization;

namespace HazMat.Clients.Portable
{
    public interface ILocalize
    {
        CultureInfo GetCurrentCultureInfo();
        void SetLocale(CultureInfo ci);
    }
}
