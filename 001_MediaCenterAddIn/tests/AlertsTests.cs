/*
 * Each test builds its own host and add-in, sends console output to a shared buffer and keeps the
 * event log in a fresh folder. It then starts Launch on a background thread as the host would and
 * sends one pipe-separated message with CopyDataSender. Because the add-in answers on its own
 * thread, every check polls the printed text or the log until the expected line appears.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using AlertService;
using MediaCenter.AddIn;
using Microsoft.MediaCenter.AddIn;
using Xunit;

// Each test loads the add-in as Media Center does and sends it a real WM_COPYDATA.
public class AlertsTests
{
    private const string Tag = "<?!EFSecurityTag!?>";
    /// <summary>
    /// Fields after the tag are a mode, a URL, the text, the caption and the button labels; per the
    /// tests, mode 0 shows a dialog and mode 1 navigates without one.
    /// </summary>
    private const string Alert = Tag + "|0|http://one/|Text|Caption|Go|Later";
    private readonly StringWriter output = new StringWriter();
    private readonly AddInHost host = new AddInHost();
    private readonly Alerts alerts = new Alerts();

    public AlertsTests()
    {
        // Mono's EventLog reads this variable, so each test gets an empty local store and never
        // sees entries written by another test.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()));
        // Synchronized because the add-in writes from its own thread while the test reads Printed.
        Console.SetOut(TextWriter.Synchronized(output));
    }

    private string Printed => output.ToString();

    /// <summary>
    /// Gives up after 10000 ms and returns false, so Assert.True fails instead of hanging.
    /// </summary>
    private static bool Waits(Func<bool> condition) => SpinWait.SpinUntil(condition, 10000);

    private void Launch(string answers = "")
    {
        // These lines answer HostControl.Dialog: "1" yields 99 + 1 = 100, the first custom button;
        // an empty reader gives null, which fails TryParse and yields 0.
        Console.SetIn(new StringReader(answers));
        ((IAddInModule)alerts).Initialize(null, null);
        new Thread(() => ((IAddInEntryPoint)alerts).Launch(host)) { IsBackground = true }.Start();
        // Sending before the handle is set, or before Init has run, would miss the window or the
        // UI manager.
        Assert.True(Waits(() => alerts.Handle != IntPtr.Zero && Printed.Contains("CCU_UIMgr Init CCU")));
    }

    [Fact]
    public void AlertAnsweredWithFirstButtonShowsDialogAndNavigates()
    {
        Launch("1\n");
        CopyDataSender.Send(alerts.Handle, Alert);
        Assert.True(Waits(() => Printed.Contains("NavigateToPage ExtensibilityURL http://one/")));
        Assert.Contains(string.Join(Environment.NewLine, "Dialog: Caption", "Text", "  1. Go", "  2. Later"), Printed);
        Assert.DoesNotContain("IsPopUp", Printed);
    }

    [Fact]
    public void AlertAnsweredWithSecondButtonTurnsPopUpOff()
    {
        // "2" yields button code 101, the second custom button.
        Launch("2\n");
        CopyDataSender.Send(alerts.Handle, Alert);
        Assert.True(Waits(() => Printed.Contains("CCU_UIMgr CCU: IsPopUp = 0")));
        Assert.Contains("Dialog: Caption", Printed);
        Assert.DoesNotContain("NavigateToPage", Printed);
    }

    [Fact]
    public void NavigateGoesToThePageWithoutDialog()
    {
        Launch();
        CopyDataSender.Send(alerts.Handle, Tag + "|1|http://two/");
        Assert.True(Waits(() => Printed.Contains("NavigateToPage ExtensibilityURL http://two/")));
        Assert.DoesNotContain("Dialog", Printed);
    }

    [Fact]
    public void MessageWithoutSecurityTagIsRefused()
    {
        Launch("1\n");
        CopyDataSender.Send(alerts.Handle, "<?!Other!?>|0|http://one/|Text|Caption|Go|Later");
        EventLog log = new EventLog("IntelDH");
        // The add-in creates the log with its first entry and writes each on its own thread: a read before or during that throws.
        Assert.True(Waits(() => { try { return log.Entries.Cast<EventLogEntry>().Any(e => e.Message == "Not a Valid Add-in"); } catch (Exception) { return false; } }));
        Assert.Equal("AlertAddin", log.Entries[0].Source);
        Assert.DoesNotContain("Dialog", Printed);
        Assert.DoesNotContain("NavigateToPage", Printed);
    }

    [Fact]
    public void FullScreenVideoShowsNothingAndTurnsPopUpOff()
    {
        host.CurrentExperience = new MediaExperience { IsFullScreen = true };
        Launch("1\n");
        CopyDataSender.Send(alerts.Handle, Alert);
        Assert.True(Waits(() => Printed.Contains("CCU_UIMgr CCU: IsPopUp = 0")));
        Assert.DoesNotContain("Dialog", Printed);
    }

    [Fact]
    public void UninitializeResetsFlashDetectedAndDisposeReleasesWindow()
    {
        Launch();
        ((IAddInModule)alerts).Uninitialize();
        Assert.Contains("CCU_UIMgr CCU: FlashDetected = 0", Printed);
        alerts.Dispose();
        // Dispose resets Handle to zero.
        Assert.Equal(IntPtr.Zero, alerts.Handle);
    }
}
