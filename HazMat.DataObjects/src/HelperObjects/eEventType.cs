namespace HazMat.DataObjects
{
    /// <summary>
    /// Kind of event a returned message reports; Information (0) is a plain success.
    /// </summary>
    public enum eEventType
    {
        Information,
        Warning
    }
}
