/*
 * Hooks every message of the WPF thread before it is dispatched. It turns a Ctrl-held wheel over
 * the given WinForms WebBrowser into a CSS zoom on the page body. The zoom level lives in the
 * closure and is put back on each newly loaded page.
 */
using System.Windows.Forms;
using System.Windows.Interop;

namespace HelpSystem
{
    /// <summary>
    /// Ctrl + mouse wheel zooms the page shown in a WebBrowser hosted in the WPF window
    /// </summary>
    static class WebBrowserZoomInvoker
    {
        const int WM_MOUSEWHEEL = 0x020A;
        const int MK_CONTROL = 0x0008;

        public static void AddZoomInvoker(WebBrowser webBrowser)
        {
            int zoom = 100;
            ComponentDispatcher.ThreadFilterMessage += (ref MSG msg, ref bool handled) =>
            {
                if (msg.message != WM_MOUSEWHEEL || ((int)(long)msg.wParam & MK_CONTROL) == 0 ||
                    Control.FromChildHandle(msg.hwnd) != webBrowser || webBrowser.Document == null || webBrowser.Document.Body == null)
                {
                    return;
                }
                // The wheel delta is the signed high word of wParam. A forward notch adds 10 and a
                // backward notch subtracts 10, with 10 as the floor. For example, 100 followed by
                // two backward notches gives 80.
                zoom = System.Math.Max(10, zoom + ((short)((long)msg.wParam >> 16) > 0 ? 10 : -10));
                webBrowser.Document.Body.Style = "zoom:" + zoom + "%";
                handled = true;
            };
            webBrowser.DocumentCompleted += (sender, e) =>
            {
                if (zoom != 100 && webBrowser.Document.Body != null)
                {
                    webBrowser.Document.Body.Style = "zoom:" + zoom + "%";
                }
            };
        }
    }
}
