/*
 * Static holder that groups a five-value status enum for quantified and unquantified waste.
 */
namespace HazMat.DataObjects.HelperObjects
{
    public static class Enums
    {
        public enum eUnitWasteQuantifiedStatus
        {
            ContainsBothQuantifiedAndUnquantified,
            ContainsNoTrackedItem,
            Error,
            Quantified,
            UnQuantified
        }
    }
}
