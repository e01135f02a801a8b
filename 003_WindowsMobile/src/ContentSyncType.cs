namespace MobileBaseLib
{
    /// <summary>
    /// The content type that a WMProgressCallBack call concerns.
    /// </summary>
    public enum ContentSyncType
    {
    }
}
