/*
 * Installs the option into the host and removes it again. InstallImp keeps the option handle and
 * simulation flag, connects to the host and starts the application. It then registers every
 * measurement prototype under its mnemonic and adds the option's menu items, keeping each returned
 * id. Uninstall marks the option as uninstalling before the application is disposed.
 */
using System;
using System.Runtime.InteropServices;

namespace ETOOption
{
    public partial class ETOOptionInterface
    {
        private const string MenuName = "ETO\\";

        /// <summary>
        /// Starts the option for the host: the application with its windows, log and module, the
        /// measurements registered under their mnemonics, and the option's menu items, whose ids
        /// CommandMessage dispatches.
        /// </summary>
        private Boolean InstallImp(int optHandle, int mainWndHandle, int bSimulating)
        {
            hOption = optHandle;
            simCode = bSimulating;
            ConnectToMultiVu();

            ACTApplication app = ACTApplication.Instance();
            app.Startup(this, mainWndHandle);

            CommandRepository commands = app.MeasureManager;
            for (int i = 0; i < commands.PrototypeCount; i++)
            {
                // The prototype index i goes to the host with the mnemonic. The handle the host
                // returns is recorded both as the measurement's handle and as its toolbar handle
                // for i.
                int measureHandle = pMultiVu.RegisterMeasurement(commands.GetMnemonic(i), GetType().FullName, i);
                commands.AddMeasureHandle(i, measureHandle);
                commands.RecordToolbarHandle(measureHandle, i);
            }

            // The slots follow ShowChild's dialog ids, not menu order: Sample Configuration is
            // added fourth yet stored in slot 0.
            dialogRequestID = new int[7];
            consoleID = pMultiVu.AddMenuItem(MenuName + "Console");
            dialogRequestID[1] = pMultiVu.AddMenuItem(MenuName + "Resistance...");
            dialogRequestID[2] = pMultiVu.AddMenuItem(MenuName + "dV/dI...");
            dialogRequestID[3] = pMultiVu.AddMenuItem(MenuName + "I-V...");
            dialogRequestID[0] = pMultiVu.AddMenuItem(MenuName + "Sample Configuration...");
            dialogRequestID[4] = pMultiVu.AddMenuItem(MenuName + "Sample Installation Wizard...");
            dialogRequestID[5] = pMultiVu.AddMenuItem(MenuName + "Status Calculator...");
            dialogRequestID[6] = pMultiVu.AddMenuItem(MenuName + "Event Log");
            // Advanced, Help and About, like the console, keep ids of their own outside
            // dialogRequestID.
            showTabID = pMultiVu.AddMenuItem(MenuName + "Advanced");
            ETOHelpID = pMultiVu.AddMenuItem(MenuName + "Help");
            aboutDlgID = pMultiVu.AddMenuItem(MenuName + "About...");
            return true;
        }

        /// <summary>
        /// The host unloads the option: the application shuts down (ACTApplication.Dispose).
        /// </summary>
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.U1)]
        public Boolean Uninstall()
        {
            uninstalling = true;
            ACTApplication.Instance().Dispose();
            return true;
        }
    }
}
