namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Style and type of the messages that the view models return to their pages; a Type of 0 is
    /// success, so a client-side error is 1.
    /// </summary>
    public enum AlertStyle
    {
        Error
    }

    public enum MessageType
    {
        Client = 1
    }

    /// <summary>
    /// Which waste codes a picker lists: all of them, or the defaults synced for the zone.
    /// </summary>
    public enum DataObjectTypes
    {
        Default,
        Synced
    }
}
