/*
 * Keeps the settings for one page download: source URL, local path, HTML file name and folder
 * name. It also keeps a completion callback field and a DownloadFinish event.
 */
using System.Windows.Forms;
using ndUtility.ThreadPool;

namespace PriviZo.Banner
{
    public partial class DownloadHtml
    {
        string localPath = string.Empty;

        string url = string.Empty;
        string htmlFile = string.Empty;
        string folderName = string.Empty;

        //完成回调
        DownloadHtmlFinshedHandle finishedCallback;

        /// <summary>
        /// The arguments are stored as given, with no checks, so null or empty strings are kept
        /// unchanged.
        /// </summary>
        public DownloadHtml(string url, string localPath, string htmlFile, string folderName)
        {
            this.url = url;
            this.htmlFile = htmlFile;
            this.folderName = folderName;
            this.localPath = localPath;
        }

        public event DownloadHtmlFinshedHandle DownloadFinish;

        static DownloadHtml()
        {
            ndFunctions.Util.Startup();
        }
    }
}
