/*
 * Holds two web browsers, their page URLs and a local path, and starts a Windows Forms timer from
 * the constructor. The static constructor calls ndFunctions.Util.Startup before the first Banner
 * is used.
 */
using System.Windows.Forms;
using ndiPhone;
using System.ComponentModel;
using System.Threading;
using ndUtility.ThreadPool;

namespace PriviZo.Banner
{
    public partial class Banner
    {
        string localPath = string.Empty;
        WebBrowser browserInfo = null;
        WebBrowser browserNews = null;

        string InfoUrl = string.Empty;
        string NewsUrl = string.Empty;

        System.Windows.Forms.Timer timer = null;
        int timePast = 0;//计时器
        public Banner()
        {
            //开启刷新网页的定时器
            timer = new System.Windows.Forms.Timer();
            // The interval is 60000 ms, so Tick fires about once a minute on the UI thread that
            // runs the message loop.
            timer.Interval = 60000;
            timer.Tick += timer_Tick;
            timer.Start();
        }

        /// <summary>
        /// 新窗口弹出事件响应函数
        /// </summary>
        private void browser_NewWindow(object sender, CancelEventArgs e)
        {
        }

        /// <summary>
        /// This runs once per type, before the first instance is created or a static member is
        /// used.
        /// </summary>
        static Banner()
        {
            ndFunctions.Util.Startup();
        }
    }
}
