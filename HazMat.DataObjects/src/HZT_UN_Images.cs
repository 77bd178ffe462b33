/*
 * Holds one image row: an id, a type label and the raw image bytes.
 */
namespace HazMat.DataObjects
{
    public class HZT_UN_Images :BaseDataObject
    {

        public string HZ_Imageid { get; set; }// varchar(20)

        public string HZ_ImageType { get; set; }// varchar(30)

        public byte[] HZ_UNImage { get; set; }// image

    }
}
