''' <summary>
''' Help window of the main form (Help > Zip Logs Help), shown at the cursor.
''' </summary>
Public Class frmHelp

    ''' <summary>
    ''' Runs once when the form loads, so the help text is set before the window first draws.
    ''' </summary>
    Private Sub frmHelp_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Joins the lines with vbNewLine so each entry gets a line of its own in the text box, and
        ' each empty string becomes a blank line between the groups of options.
        txtHelp.Text = String.Join(vbNewLine, {
            "Zip Logs collects the log files of the installed system into one zip archive to send to PelroZo service.",
            "",
            "Select System: shown when more than one system is installed; choose the system whose files are collected.",
            "",
            "Include Module Information and SROMs: reads the SROM and the module information of each module found on the CAN bus.",
            "Include Software Versions: runs the Versions tool of the system to list the installed software.",
            "Include Firmware Versions: adds the firmware versions of the CAN modules to that list; available only with software versions.",
            "",
            "Zip Logs: collects the files and writes the archive to C:\QDLogs\ZipLogs\. The status line shows the progress and where the archive was written.",
            "Browse To Output File: opens the folder of the archive with the archive selected."})
        ' Clears any selection and puts the caret at the start, so the text is shown from its top
        ' with nothing highlighted.
        txtHelp.Select(0, 0)
    End Sub

End Class
