using System;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows;

namespace HelpSystem
{
    /// <summary>
    /// HelpSystem.exe [topic]: opens the help at the topic; a second start hands the topic to the running viewer
    /// </summary>
    public partial class App : Application
    {
        //culture folder beside the program that holds ZwHelp.ini and Help
        public static string m_Culture = "en-US";
        private Mutex m_OneInstance;

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            string strCulture = CultureInfo.CurrentUICulture.Name;
            if (Directory.Exists(System.Windows.Forms.Application.StartupPath + "\\" + strCulture))
            {
                m_Culture = strCulture;
            }
            string strTopic = e.Args.Length > 0 ? e.Args[0] : null;
            bool bFirst;
            m_OneInstance = new Mutex(true, "HelpSystem.OneInstance", out bFirst);
            if (!bFirst)
            {
                File.WriteAllText(Environment.GetEnvironmentVariable("TEMP") + "\\" + "zwhelpargs.txt", "topic=" + strTopic);
                NativeMethods.PostMessage(NativeMethods.HWND_BROADCAST, OneInstance.WmShowfirstinstance, IntPtr.Zero, IntPtr.Zero);
                Shutdown();
                return;
            }
            new MainWindow(strTopic).Show();
        }
    }
}
