/*
 * Acts as the COM-visible entry object the host calls through fixed dispatch IDs, and forwards
 * most calls to the ACTApplication singleton and its command repository. The constructor checks
 * the running processes to decide which host system is present and sets the static baseDirectory
 * that ACTApplication uses for its folders and ini file. CommandMessage sends host menu IDs to the
 * console, the advanced-tab toggle, the about box, help or a numbered dialog. Those IDs are fields
 * that must be assigned, by install code, before messages arrive. The static sysconfig feeds the
 * IsPpms, IsVersaLab, IsDynacool and IsMpms3 checks.
 */
using System;
using System.Runtime.InteropServices;
using System.Diagnostics;

using System.Windows.Forms;

namespace ETOOption
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComVisible(true)]
    public partial class ETOOptionInterface : IDisposable
    {
        /// <summary>
        /// Set to 0 by Install and to the caller's flags by InstallEx before both call InstallImp.
        /// </summary>
        public long m_SimFlags;
        public int hOption;
        public int simCode;
        /// <summary>
        /// Static and shared by every instance; the constructor sets it and Dispose clears it for
        /// all users.
        /// </summary>
        static public String baseDirectory;
        public int test;
        public static int starts = 0;
        public QdMultiVu pMultiVu = null;
        public int measHandle1;
        public bool uninstalling = false;

        private static SystemConfiguration sysconfig;
        private UInt32 ocxOptionMsgId;
        private String csFilePath;
        /// <summary>
        /// Holds at least seven menu IDs; CommandMessage matches indexes 0 to 6 and
        /// SetMeasureMenuItemsEnable uses 1 to 3.
        /// </summary>
        private int[] dialogRequestID;
        private int showTabID;
        private int aboutDlgID;
        private int consoleID;
        private int ETOHelpID;
        private int menuDisplayMask;
        /// <summary>
        /// Flipped by the show-tab menu item and exposed as AdvancedUser, which decides which
        /// resistance dialog ACTApplication builds.
        /// </summary>
        private bool advancedActTabDisplayed;
        private ACT_HWBase actHW;

        private enum SystemConfiguration
        {
            QDCONFIG_UNKNOWN,
            QDCONFIG_VERSALAB,
            QDCONFIG_PPMS,
            QDCONFIG_DYNACOOL,
            QDCONFIG_MPMS3
        };

        #region ETOOption methods

        /// <summary>
        /// Process names are upper-cased before comparison, and the first match in process-list
        /// order decides sysconfig. If none matches, sysconfig stays QDCONFIG_UNKNOWN and
        /// baseDirectory keeps its default value.
        /// </summary>
        public ETOOptionInterface()
        {
            Process[] systems = Process.GetProcesses();

            sysconfig = SystemConfiguration.QDCONFIG_UNKNOWN;
            for (int i = 0; i < systems.GetLength(0); ++i)
            {
                if (systems[i].ProcessName.ToUpper() == "VERSALAB")
                {
                    sysconfig = SystemConfiguration.QDCONFIG_VERSALAB;
                    break;
                }
                else if (systems[i].ProcessName.ToUpper() == "PPMSMVU")
                {
                    sysconfig = SystemConfiguration.QDCONFIG_PPMS;
                    break;
                }
                else if (systems[i].ProcessName.ToUpper() == "DYNACOOL")
                {
                    sysconfig = SystemConfiguration.QDCONFIG_DYNACOOL;
                    break;
                }
                else if (systems[i].ProcessName.ToUpper() == "SQUIDVSM")
                {
                    sysconfig = SystemConfiguration.QDCONFIG_MPMS3;
                    break;
                }
            }

            baseDirectory = "C:\\QdVersaLab";

            if (sysconfig == SystemConfiguration.QDCONFIG_PPMS)
            {
                baseDirectory = "C:\\QdPpms";
            }
            else if (sysconfig == SystemConfiguration.QDCONFIG_DYNACOOL)
            {
                baseDirectory = "C:\\QdDynacool";
            }
            else if (sysconfig == SystemConfiguration.QDCONFIG_MPMS3)
            {
                baseDirectory = "C:\\QdSquidVsm";
            }
        }

        #endregion

        #region Methods unused for this option

        [DispId(1)]
        public int SubmitDatafile(String szDatafilePath, int mode)
        {
            return 0;
        }

        #endregion

        #region Mehods overriding MeasurementOption base class

        /// <summary>
        /// Always returns false. A messageId matching none of the named IDs is checked against
        /// dialogRequestID entries 0 to 6, and the first match opens that dialog index through
        /// RequestDialog.
        /// </summary>
        [DispId(2)]
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean CommandMessage(int messageId, int wparam, int lParam)
        {
            if (messageId == this.consoleID)
            {
                // Showing the console also sets ACTActivated on the application.
                ACTApplication.Instance().actConsoleDlg.Visible = true;
                ACTApplication.Instance().ACTActivated = true;
            }
            else if (messageId == this.showTabID)
            {
                if (!advancedActTabDisplayed)
                {
                    // The menu check state is set from the value before the toggle, so the item
                    // becomes checked as the advanced tab turns on.
                    ACTApplication.Instance().pMultiVu.CheckMenuItem(this.showTabID, 1);
                }
                else
                {
                    ACTApplication.Instance().pMultiVu.CheckMenuItem(this.showTabID, 0);
                }
                advancedActTabDisplayed = (advancedActTabDisplayed ? false : true);
            }
            else if (messageId == aboutDlgID)
            {
                ACTApplication.Instance().AboutDlg.Visible = true;
            }
            else if (messageId == ETOHelpID)
            {
                // The help file is expected in the MultiVu folder under baseDirectory.
                Help.ShowHelp(ACTApplication.Instance().actMain, baseDirectory + "\\MultiVu\\qm10 Electrical Transport Option Manual.chm", HelpNavigator.TableOfContents);
            }
            else
            {
                // Stops at the first matching index; a message matching no entry does nothing.
                for (int i = 0; i <= 6; ++i)
                {
                    if (messageId == dialogRequestID[i])
                    {
                        ACTApplication.Instance().RequestDialog(i);
                        break;
                    }
                }
            }
            return false;
        }

        [DispId(3)]
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean Install(int optHandle, int mainWndHandle, int bSimulating)
        {
            this.m_SimFlags = 0;
            return InstallImp(optHandle, mainWndHandle, bSimulating);
        }

        [DispId(5)]
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean Configure()
        {
            return true;
        }

        [DispId(6)]
        public int RunSequenceMeasurement(int hMeasure, string cmdStr)
        {
            // Returns whatever status the repository gives for running the command string under
            // hMeasure.
            return ACTApplication.Instance().measManager.RunSequenceMeasure(hMeasure, cmdStr);
        }

        [DispId(7)]
        public int AbortMeasurement(int hMeasure, int bQuery)
        {
            return ACTApplication.Instance().measManager.AbortMeasure(hMeasure, bQuery);
        }

        [DispId(8)]
        public int QueryAbort(int hMeasure)
        {
            return (0);
        }

        [DispId(9)]
        public int DestroySeqCmd(int hMeasure, int hSeqCmd)
        {
            // hMeasure is ignored; only the sequence command handle is passed on.
            return ACTApplication.Instance().measManager.DestroySeqCmd(hSeqCmd);
        }

        [DispId(10)]
        public int ParseCommandString(int hMeasure, int hSeqCmd, String cmdStr)
        {
            return ACTApplication.Instance().measManager.ParseCommandString(hSeqCmd, cmdStr);
        }

        [DispId(11)]
        public string GetEditorString(int hMeasure, int hSeqCmd)
        {
            return ACTApplication.Instance().measManager.GetEditorString(hSeqCmd);
        }

        [DispId(12)]
        public string GetFileString(int hMeasure, int hSeqCmd)
        {
            return ACTApplication.Instance().measManager.GetFileString(hSeqCmd);
        }

        [DispId(13)]
        public string GetToolbarString(int hMeasure, int hSeqCmd)
        {
            // Unlike the neighbouring string getters, this passes hMeasure and ignores hSeqCmd.
            return ACTApplication.Instance().measManager.GetToolbarString(hMeasure);
        }

        [DispId(14)]
        public int EditSeqCommand(int hMeasure, int hSeqCmd)
        {
            return ACTApplication.Instance().EditSeqCommand(hMeasure, hSeqCmd);
        }

        [DispId(15)]
        public int GetClassItem(int hMeasure, int lMode, int hSeqCmd)
        {
            // lMode is not passed on.
            return ACTApplication.Instance().measManager.GetClassItem(hMeasure, hSeqCmd);
        }

        [DispId(16)]
        public int InitParams(int hMeasure, int hSeqCmd)
        {
            return (0);
        }

        [DispId(17)]
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean InstallEx(int optHandle, int mainWndHandle, int bSimulating, long canSimFlags)
        {
            this.m_SimFlags = canSimFlags;
            return InstallImp(optHandle, mainWndHandle, bSimulating);
        }

        /// <summary>
        /// Enables or disables the menu items for dialog indexes 1, 2 and 3 together, sending 1 or
        /// 0 to the host.
        /// </summary>
        public void SetMeasureMenuItemsEnable([MarshalAs(UnmanagedType.U1)] bool enable)
        {
            int menuEnable = (enable) ? 1 : 0;
            ACTApplication.Instance().pMultiVu.EnableMenuItem(dialogRequestID[1], menuEnable);
            ACTApplication.Instance().pMultiVu.EnableMenuItem(dialogRequestID[2], menuEnable);
            ACTApplication.Instance().pMultiVu.EnableMenuItem(dialogRequestID[3], menuEnable);

        }

        #endregion

        #region Members
        private void ConnectToMultiVu()
        {
            pMultiVu = new QdMultiVu(hOption);
        }

        #endregion

        #region Properties

        public Boolean AdvancedUser
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.advancedActTabDisplayed;
            }
        }

        public int MeasureMenuDisplayMask
        {
            set
            {
                this.menuDisplayMask = value;
            }
        }

        public static Boolean IsPpms
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (sysconfig == SystemConfiguration.QDCONFIG_PPMS);
            }
        }

        public static Boolean IsVersaLab
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (sysconfig == SystemConfiguration.QDCONFIG_VERSALAB);
            }
        }

        public static Boolean IsDynacool
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (sysconfig == SystemConfiguration.QDCONFIG_DYNACOOL);
            }
        }

        public static Boolean IsMpms3
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return (sysconfig == SystemConfiguration.QDCONFIG_MPMS3);
            }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Both paths clear the same references, including the static baseDirectory, so later code
        /// that builds paths from it gets null.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] Boolean i_disposing)
        {
            if (i_disposing)
            {
                disposeManagedCpp();
            }
            else
            {
                disposeUnmanagedCpp();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void disposeManagedCpp()
        {
            pMultiVu = null;
            csFilePath = null;
            actHW = null;
            dialogRequestID = null;
            baseDirectory = null;
        }

        private void disposeUnmanagedCpp()
        {
            pMultiVu = null;
            csFilePath = null;
            actHW = null;
            dialogRequestID = null;
            baseDirectory = null;
        }

        #endregion

    }

}
