// Does the host's part: loads the add-in into the stand-in Media Center host and sends it each argument as
// one WM_COPYDATA. --fullscreen plays full-screen video while the messages arrive.
using System;
using System.Linq;
using System.Threading;
using AlertService;
using MediaCenter.AddIn;
using Microsoft.MediaCenter.AddIn;

static class Program
{
    static void Main(string[] args)
    {
        AddInHost host = new AddInHost();
        if (args.Contains("--fullscreen"))
        {
            host.CurrentExperience = new MediaExperience { IsFullScreen = true };
        }

        Alerts alerts = new Alerts();
        ((IAddInModule)alerts).Initialize(null, null);
        new Thread(() => ((IAddInEntryPoint)alerts).Launch(host)) { IsBackground = true }.Start();
        while (alerts.Handle == IntPtr.Zero)
        {
            Thread.Sleep(50);
        }

        foreach (string message in args.Where(a => a != "--fullscreen"))
        {
            CopyDataSender.Send(alerts.Handle, message);
            Thread.Sleep(1000);
        }

        ((IAddInModule)alerts).Uninitialize();
        alerts.Dispose();
    }
}
