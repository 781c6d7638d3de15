// Stand-in for the alert service's sending side: on Windows, user32's SendMessage with WM_COPYDATA.
// Mono has no user32, so the message goes through Mono's internal XplatUI.SendMessage. Called from another
// thread, that only queues the message and returns at once, so it is called on the window's own thread (the
// queued call that Control.Invoke uses), and Send waits for it before it frees the data.
namespace AlertService
{
    using System;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    public static class CopyDataSender
    {
        private const int WM_COPYDATA = 0x4A;

        [StructLayout(LayoutKind.Sequential)]
        private struct COPYDATASTRUCT
        {
            public IntPtr dwData;
            public int cbData;
            public IntPtr lpData;
        }

        public static void Send(IntPtr window, string data)
        {
            const BindingFlags Internal = BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
            Assembly forms = typeof(NativeWindow).Assembly;
            Type msg = forms.GetType("System.Windows.Forms.Msg");
            Type xplatUI = forms.GetType("System.Windows.Forms.XplatUI");
            MethodInfo sendMessage = xplatUI.GetMethod("SendMessage", Internal, null,
                new[] { typeof(IntPtr), msg, typeof(IntPtr), typeof(IntPtr) }, null);

            COPYDATASTRUCT cds = new COPYDATASTRUCT();
            cds.cbData = (data.Length + 1) * 2;
            cds.lpData = Marshal.StringToHGlobalUni(data);
            IntPtr lParam = Marshal.AllocHGlobal(Marshal.SizeOf(cds));
            try
            {
                Marshal.StructureToPtr(cds, lParam, false);
                object[] args = { window, Enum.ToObject(msg, WM_COPYDATA), IntPtr.Zero, lParam };
                Type dataType = forms.GetType("System.Windows.Forms.AsyncMethodData");
                object call = Activator.CreateInstance(dataType);
                IAsyncResult done = (IAsyncResult)Activator.CreateInstance(forms.GetType("System.Windows.Forms.AsyncMethodResult"));
                dataType.GetField("Handle").SetValue(call, window);
                dataType.GetField("Method").SetValue(call, new Func<object>(() => sendMessage.Invoke(null, args)));
                dataType.GetField("Result").SetValue(call, done);
                xplatUI.GetMethod("SendAsyncMethod", Internal).Invoke(null, new[] { call });
                done.AsyncWaitHandle.WaitOne();
            }
            finally
            {
                Marshal.FreeHGlobal(lParam);
                Marshal.FreeHGlobal(cds.lpData);
            }
        }
    }
}
