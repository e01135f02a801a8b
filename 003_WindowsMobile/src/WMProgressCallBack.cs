/*
 * Sync progress callbacks. Each one names the ContentSyncType it reports, with counts, a result
 * object, an error or a cancel.
 */
using MobileBaseLib;

namespace WindowsMobile
{
    public interface WMProgressCallBack
    {
        void OnError(ContentSyncType type);
        void OnProgress(ContentSyncType type, long already, long total);
        void OnFinish(ContentSyncType type, object code);
        void OnCancel(ContentSyncType type);
    }
}
