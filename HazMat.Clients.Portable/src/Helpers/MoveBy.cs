namespace HazMat.Clients.Portable.Helpers
{
    /// <summary>
    /// For use when moving one or more inventory drums.
    /// </summary>
    public enum MoveBy
    {
        /// <summary>
        /// For use when a user wants to enter just a shipping number.
        /// </summary>
        ByShippingID = 3,
        /// <summary>
        /// For use when a user wants to enter a batch number.
        /// </summary>
        ByBatch = 0,
        /// <summary>
        /// Values are explicit and out of declaration order, so renumbering changes any stored or
        /// compared value.
        /// </summary>
        ByZone = 2,
        /// <summary>
        /// Moves drums chosen by unit.
        /// </summary>
        ByUnit = 1
    }
}
