namespace HelpSystem
{
    /// <summary>
    /// A second start hands its topic to the running viewer: it writes %TEMP%\zwhelpargs.txt and posts this message
    /// </summary>
    static class OneInstance
    {
        public static readonly int WmShowfirstinstance = NativeMethods.RegisterWindowMessage("HelpSystem.WmShowfirstinstance");
    }
}
