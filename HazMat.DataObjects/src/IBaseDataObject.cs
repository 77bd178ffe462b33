/*
 * Contract for an object that carries a string id and a byte-array version.
 */
namespace HazMat.DataObjects
{
    public interface IBaseDataObject
    {
        string id { get; set; }

        byte[] version { get; set; }

       
    }
}
