// Stand-in for Windows Media Center's Microsoft.MediaCenter.AddIn types, which exist only inside Media Center.
// Only what Alerts.cs calls. Dialog and NavigateToPage talk to the viewer on standard input and output.
namespace Microsoft.MediaCenter.AddIn
{
    using System;
    using System.Collections;

    public interface IAddInModule
    {
        void Initialize(IDictionary dictAppInfo, IDictionary dictEntryPoint);
        void Uninitialize();
    }

    public interface IAddInEntryPoint
    {
        void Launch(AddInHost host);
    }

    public enum PageId
    {
        ExtensibilityURL
    }

    public class MediaExperience
    {
        public bool IsFullScreen { get; set; }
    }

    public class AddInHost
    {
        public HostControl HostControl { get; } = new HostControl();

        // Null while nothing plays.
        public MediaExperience CurrentExperience { get; set; }
    }

    public class HostControl
    {
        // Custom buttons are numbered from 100 on, in the order given.
        public int Dialog(string text, string caption, object[] buttonCodes, int timeout, bool isModal, string imagePath, Action<int> callback)
        {
            Console.WriteLine("Dialog: " + caption);
            Console.WriteLine(text);
            for (int i = 0; i < buttonCodes.Length; i++)
            {
                Console.WriteLine("  " + (i + 1) + ". " + buttonCodes[i]);
            }
            Console.WriteLine("Button?");
            int number;
            return int.TryParse(Console.ReadLine(), out number) ? 99 + number : 0;
        }

        public void NavigateToPage(PageId page, object parameters)
        {
            Console.WriteLine("NavigateToPage " + page + " " + parameters);
        }
    }
}
