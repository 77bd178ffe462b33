/*
 * Declares an asynchronous barcode scan that yields a ZXing Result.
 */
using System.Threading.Tasks;
using ZXing;

namespace HazMat.Clients.Portable
{
    public interface IScanner
    {
        Task<Result> BarcodeScan();
    }
}
