namespace HazMat.Utils.Helpers
{
    /// <summary>
    /// Style and type of a message shown in a modal window; a Type of 0 is success, so an error
    /// is 1.
    /// </summary>
    public enum eMSG_STYLE
    {
        MSG_MODAL_WINDOW_STYLE
    }

    public enum eMSG_TYPE
    {
        MSG_ERROR = 1
    }
}
