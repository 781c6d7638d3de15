/*
 * Receives alert requests from other processes as WM_COPYDATA messages sent to a hidden
 * message-only window and turns them into Media Center dialogs or page navigation. Launch runs
 * Init to create the window, event log and CCU_UIMgr manager, then loops forever pumping messages,
 * so WndProc runs on that thread. Each message is decoded into '|'-separated fields and handed to
 * a new worker thread, which checks the security tag and either shows a dialog or navigates. When
 * the host is full screen, no fields are read; a worker only turns the pop-up flag off.
 */
namespace MediaCenter.AddIn
{   
    using System;
	using System.Runtime.InteropServices;
	using System.Diagnostics;
    using System.Collections;
    using System.Windows.Forms;
	using Microsoft.MediaCenter.AddIn;
    using CCU_UIMgr;


	public class Alerts : NativeWindow, IAddInModule, IAddInEntryPoint, IDisposable
	{

		/// <summary>
		/// Message code compared in WndProc; all other messages pass straight to the base handler.
		/// </summary>
		public const int WM_COPYDATA = 0x4A;

        private const string WINDOWTITLE_SERVER = "EFMCEAlertAddin";

        /// <summary>
        /// HandleAlert compares the Dialog return value against this; only on a match does it
        /// navigate.
        /// </summary>
        private const int YES_BTN = 100;
        
        private const string ALERT = "0";

        /// <summary>
        /// Must match the first '|' field exactly, or the message is only logged and ignored.
        /// </summary>
        private const string SECURITY_TAG = "<?!EFSecurityTag!?>";

        private string s_POP_UP_OFF = "0";

        private string s_POP_UP_Str = "IsPopUp";
        private string s_FLASH_DETECT = "FlashDetected";

        private string s_RESET_FLASH = "0";

        private string s_CCU ="CCU";
        

        private HostControl m_hcControl; 
		private CCCU_UIManagerClass m_UImgr;
        [ThreadStatic]
        private static string[] m_args;
        private EventLog m_EventLog;
        private System.Threading.Thread m_HandleAlertThread;
        private bool m_Init;
        private bool m_Disposed;
        private AddInHost m_AddinHost;

        public Alerts()
		{

         m_Init = false;   
		}

        void IAddInModule.Initialize(System.Collections.IDictionary dictAppInfo, System.Collections.IDictionary dictEntryPoint)
		{
		}

		/// <summary>
		/// Resets the flash-detected value in the manager on unload, which needs Init to have
		/// created m_UImgr.
		/// </summary>
		void IAddInModule.Uninitialize()
		{
            try
            {
                m_UImgr.SetData(s_FLASH_DETECT, s_RESET_FLASH);
            }
            catch (Exception Exp)
            {
                HandleError(Exp.Message);
            }
		}

        /// <summary>
        /// Returns false and leaves m_Init false if a COMException occurs. Launch then never starts
        /// its loop, so no messages are received.
        /// </summary>
        private bool Init()
        {
            try
		    {
                CreateParams createParams = new CreateParams();
                createParams.Caption = WINDOWTITLE_SERVER;

                // Gives the NativeWindow a real handle with the fixed caption, which is what lets
                // WndProc receive messages.
                this.CreateHandle(createParams);

             
                m_EventLog = new EventLog("IntelDH");
                m_EventLog.Source = "AlertAddin";
			    m_UImgr = new CCCU_UIManagerClass();
			    m_UImgr.Init(s_CCU);
                m_Init = true;
    
            }
            catch (COMException exp)
            {
                HandleError(exp.Message);
            }
            return m_Init;
        }

       
		void IAddInEntryPoint.Launch(AddInHost host)
		{
            if (Init())
            {
                try
                {
                    // Never exits on its own; Application.DoEvents dispatches queued window
                    // messages to WndProc between 100 ms sleeps. The host and its HostControl are
                    // stored here on each pass.
                    while (true)
                    {
                        System.Threading.Thread.Sleep(100);

                        m_AddinHost = host;
                        m_hcControl=host.HostControl; 

                        Application.DoEvents();
                    }
                }
                catch (COMException exp)
                {
                    HandleError(exp.Message);
                }
            }
		}
        protected override void WndProc(ref Message alertMsg)
        {
            if (alertMsg.Msg == WM_COPYDATA)
            {
                // Marshal the data from the unmanaged memory block to a 
                // COPYDATASTRUCT struct.
                try
                {
                    bool isFullScreen = false;
                    
                    // A null current experience counts as not full screen.
                    MediaExperience mediaExperience = m_AddinHost.CurrentExperience;
                    
                    if(mediaExperience != null)
                    {
                        isFullScreen = mediaExperience.IsFullScreen;
                    }
                    if(isFullScreen != true)
                    {
                        COPYDATASTRUCT cds =  (COPYDATASTRUCT)Marshal.PtrToStructure(alertMsg.LParam,typeof(COPYDATASTRUCT));

                        // cbData is a byte count, so halving it gives UTF-16 characters: 20 bytes
                        // read as 10 chars, and trailing NULs are trimmed.
                        string stringData = Marshal.PtrToStringUni(cds.lpData, cds.cbData / 2).TrimEnd('\0');

                        // Split always returns at least one element, even for an empty string.
                        string[] args = stringData.Split('|');

                        if (args.Length > 0)
                        {
                            // The delegate captures the local args and copies it into the
                            // thread-static field on the new thread before ProcessAlertData runs.
                            m_HandleAlertThread = new System.Threading.Thread(new System.Threading.ThreadStart(delegate { m_args = args; ProcessAlertData(); }));
                            m_HandleAlertThread.Start();
                        }
                    
                    }
                    else
                    {
                        m_HandleAlertThread = new System.Threading.Thread(new System.Threading.ThreadStart(HandleFullScreenVideo));
                        m_HandleAlertThread.Start();

                    }

                }
                catch (Exception exp)
                {
                    HandleError(exp.Message);
                }

            }
            // Always runs, so the base class still handles every message, WM_COPYDATA included.
            base.WndProc(ref alertMsg);
        }
     
        public void HandleFullScreenVideo()
        {
            try
            {
                m_UImgr.SetData(s_POP_UP_Str,s_POP_UP_OFF);
        
            }
            catch (Exception exp)
            {
                HandleError(exp.Message);
            }
        
            try
            {
                // Ends the worker by aborting its own thread; the catch below logs the abort
                // message.
                System.Threading.Thread.CurrentThread.Abort();
            }
            catch (Exception exp)
            {
                HandleError(exp.Message);
            }
        }

        /// <summary>
        /// Expected fields: [0] security tag, [1] ALERT for a dialog or anything else to navigate,
        /// [2] the page URL. Fewer fields raise IndexOutOfRangeException, which is logged.
        /// </summary>
        public void ProcessAlertData()
        {
            m_EventLog.WriteEntry("In ProcessAlertData");
            try
            {
                if (m_args[0] == SECURITY_TAG)
                {

                    // Call to show dialog.

                    if (m_args[1] == ALERT)
                    {
                        // Call ShowDialog method.
                        HandleAlert();
                    }
                    else
                    {
                        // Navigate
                        System.Threading.Thread.Sleep(200);
                        m_EventLog.WriteEntry("page to navigate is ");
                        m_EventLog.WriteEntry(m_args[2]);
                        // Navigation happens without any dialog, after a 200 ms pause.
                        m_hcControl.NavigateToPage(PageId.ExtensibilityURL, m_args[2]);
                        
                    }
                }
                else
                {
                    m_EventLog.WriteEntry("Not a Valid Add-in");
                }
            }
            catch (Exception exp)
            {
                HandleError(exp.Message);
            }
        
            try
            {
                System.Threading.Thread.CurrentThread.Abort();
            }
            catch (Exception exp)
            {
                HandleError(exp.Message);
            }
        }

        /// <summary>
        /// Writes to m_EventLog, so it relies on Init having created it.
        /// </summary>
        private void HandleError(string Message)
        {
            if (Message != null)
            {
				m_EventLog.WriteEntry(Message); 
            }
        }
        
		public void HandleAlert()
        {
            try
            {

                // Uses fields [3] and [4] as the first two Dialog arguments and [5] and [6] as the
                // two button entries, with no timeout and modal. This needs at least seven fields.
                int result = m_hcControl.Dialog(
					m_args[3],
					m_args[4],
					new object[] {m_args[5],m_args[6]},
					-1,/* no timeout*/
					true/* modal*/,
					null,
					null);
                if (result == YES_BTN)
                {
                    m_hcControl.NavigateToPage(PageId.ExtensibilityURL, m_args[2]);
                }
                else
                {
                    // Any result other than YES_BTN turns the pop-up flag off in the manager.
                    m_UImgr.SetData(s_POP_UP_Str, s_POP_UP_OFF);
                }

        	}
            catch (COMException exp)
            {
                HandleError(exp.Message);
            }
        }

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Detaches the window handle at most once. m_Disposed is set whether or not a handle
        /// existed.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!m_Disposed)
            {
                if (!this.Handle.Equals(IntPtr.Zero))
                {
                    this.ReleaseHandle();
                }
            }
            m_Disposed = true;
        }
        ~Alerts()
        {
            Dispose(false);
        }
        [StructLayout(LayoutKind.Sequential, CharSet=CharSet.Unicode)]
        private struct COPYDATASTRUCT
        {
            /// <summary>
            /// Field order and types follow the Win32 COPYDATASTRUCT layout that PtrToStructure
            /// reads from LParam.
            /// </summary>
            public IntPtr dwData;
            public int cbData;
            public IntPtr lpData;
        }  
	
	}

	
}
