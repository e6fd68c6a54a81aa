// Stand-in for the instrument host program that loads the Electrical Transport option: it creates
// ETOOption.ETOOptionInterface, installs it with this window's handle (simulating unless started with
// --hardware), puts the option's menu items into its menu and passes their clicks to CommandMessage,
// runs sequence files one command line at a time, edits a line of one in the option's editor
// (File > Edit Sequence...), and unloads the option when the window closes.
// Start: mono ETOHost.exe [--hardware] [sequence file]
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using ETOOption;

namespace ETOHost
{
    public class HostForm : Form
    {
        /// <summary>The one running host window, which every HostObject answers through.</summary>
        public static HostForm Current;

        public ETOOptionInterface Option;
        public volatile bool Holdoff;
        public volatile bool SequenceRunning;
        /// <summary>The sample temperature in K that the host reports to the option.</summary>
        public double Temperature = 300.0;
        private readonly DateTime started = DateTime.Now;

        private readonly bool simulating;
        private readonly string startSequence;
        private readonly MenuStrip menu = new MenuStrip();
        private readonly ToolStripStatusLabel status = new ToolStripStatusLabel();
        private readonly Dictionary<string, int> measureHandles = new Dictionary<string, int>();
        private readonly Dictionary<int, ToolStripMenuItem> optionItems = new Dictionary<int, ToolStripMenuItem>();
        private int lastMeasureHandle = 1000;
        private int lastMenuId = 40000;

        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.Run(new HostForm(!args.Contains("--hardware"), args.FirstOrDefault(a => !a.StartsWith("--"))));
        }

        public HostForm(bool simulating, string sequenceFile = null)
        {
            Current = this;
            this.simulating = simulating;
            startSequence = sequenceFile;
            Text = "ETO Host" + (simulating ? " (simulating)" : "");
            ClientSize = new Size(560, 300);
            ToolStripMenuItem file = new ToolStripMenuItem("&File");
            file.DropDownItems.Add("&Run Sequence...", null, (s, e) => ChooseSequence(path => _ = RunSequence(path)));
            file.DropDownItems.Add("&Edit Sequence...", null, (s, e) => ChooseSequence(EditSequence));
            file.DropDownItems.Add("E&xit", null, (s, e) => Close());
            menu.Items.Add(file);
            StatusStrip bar = new StatusStrip();
            bar.Items.Add(status);
            Controls.Add(bar);
            Controls.Add(menu);
            MainMenuStrip = menu;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            Option = new ETOOptionInterface();
            bool installed = Option.InstallEx(1, Handle.ToInt32(), simulating ? 1 : 0, 0);
            status.Text = installed ? "Option installed" : "Option install failed";
            if (installed && startSequence != null)
                _ = RunSequence(startSequence);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (Option != null)
            {
                Option.Uninstall();
                Option.Dispose();
            }
            base.OnFormClosed(e);
        }

        public int RegisterMeasurement(string measureName)
        {
            measureHandles[measureName] = ++lastMeasureHandle;
            return lastMeasureHandle;
        }

        /// <summary>
        /// menuStr is "Menu\Item" (more parts make submenus); a bare item goes into the Measure menu.
        /// Returns the item's message id, which a click passes to CommandMessage.
        /// </summary>
        public int AddMenuItem(string menuStr)
        {
            string[] parts = menuStr.Split('\\');
            if (parts.Length == 1)
                parts = new[] { "Measure", menuStr };
            ToolStripItemCollection items = menu.Items;
            for (int i = 0; i < parts.Length - 1; ++i)
            {
                ToolStripMenuItem sub = items.OfType<ToolStripMenuItem>().FirstOrDefault(m => m.Text == parts[i]);
                if (sub == null)
                    items.Add(sub = new ToolStripMenuItem(parts[i]));
                items = sub.DropDownItems;
            }
            int id = ++lastMenuId;
            ToolStripMenuItem item = new ToolStripMenuItem(parts[parts.Length - 1]);
            item.Click += (s, e) => Option.CommandMessage(id, 0, 0);
            items.Add(item);
            optionItems[id] = item;
            return id;
        }

        public TimeSpan Uptime
        {
            get { return DateTime.Now - started; }
        }

        /// <summary>The handle of the measurement a command line names by its first word, else 0.</summary>
        public int MeasureHandle(string line)
        {
            int hMeasure;
            return measureHandles.TryGetValue(line.Trim().Split(' ')[0], out hMeasure) ? hMeasure : 0;
        }

        public ToolStripMenuItem OptionMenuItem(int msgId)
        {
            return optionItems[msgId];
        }

        /// <summary>Menu calls may come from the option's worker threads.</summary>
        public void OnUi(Action action)
        {
            if (InvokeRequired)
                BeginInvoke(action);
            else
                action();
        }

        private void ChooseSequence(Action<string> open)
        {
            using (OpenFileDialog dlg = new OpenFileDialog())
            {
                dlg.Filter = "Sequence files (*.seq)|*.seq|All files (*.*)|*.*";
                if (dlg.ShowDialog(this) == DialogResult.OK)
                    open(dlg.FileName);
            }
        }

        /// <summary>
        /// Shows the lines of a sequence file; Edit (or a double click) opens the option's editor of
        /// the chosen line and, on OK, puts the edited line into the list and the file.
        /// </summary>
        public void EditSequence(string path)
        {
            Form editor = new Form { Text = "Sequence: " + path, ClientSize = new Size(560, 240), ShowInTaskbar = false };
            ListBox lines = new ListBox { Dock = DockStyle.Fill, HorizontalScrollbar = true };
            lines.Items.AddRange(File.ReadAllLines(path).Where(l => l.Trim().Length > 0).ToArray());
            Button edit = new Button { Text = "Edit", Dock = DockStyle.Bottom };
            EventHandler editChosen = (s, e) =>
            {
                int index = lines.SelectedIndex;
                string edited = index < 0 ? null : EditLine(lines.Items[index].ToString());
                if (edited == null)
                    return;
                lines.Items[index] = edited;
                File.WriteAllLines(path, lines.Items.Cast<string>());
                status.Text = "Edited: " + edited;
            };
            edit.Click += editChosen;
            lines.DoubleClick += editChosen;
            editor.Controls.Add(lines);
            editor.Controls.Add(edit);
            editor.Show(this);
        }

        /// <summary>
        /// Edits one command line as the host's sequence editor does: the line becomes a sequence
        /// item, EditSeqCommand opens the option's editor, and on OK (0) the item's GetFileString is
        /// the new line. Returns null when the line names no measurement or the edit is cancelled.
        /// </summary>
        public string EditLine(string line)
        {
            int hMeasure = MeasureHandle(line);
            if (hMeasure == 0)
                return null;
            int hSeq = Option.GetClassItem(hMeasure, 0, 0);
            Option.ParseCommandString(hMeasure, hSeq, line.Trim());
            string edited = Option.EditSeqCommand(hMeasure, hSeq) == 0 ? Option.GetFileString(hMeasure, hSeq) : null;
            Option.DestroySeqCmd(hMeasure, hSeq);
            return edited;
        }

        /// <summary>
        /// Runs each non-empty line of the file as one option command, waiting for each to finish;
        /// stops at the first line that names no registered measurement. Returns true when all ran.
        /// </summary>
        public async Task<bool> RunSequence(string path)
        {
            if (SequenceRunning)
                return false;
            SequenceRunning = true;
            string failed = null;
            try
            {
                foreach (string line in File.ReadAllLines(path).Select(l => l.Trim()).Where(l => l.Length > 0))
                {
                    status.Text = "Running: " + line;
                    if (!await RunLine(line))
                    {
                        failed = line;
                        break;
                    }
                }
            }
            finally
            {
                SequenceRunning = false;
            }
            status.Text = failed == null ? "Sequence complete: " + path : "Sequence stopped at: " + failed;
            return failed == null;
        }

        /// <summary>
        /// The first word of a line is the mnemonic the measurement was registered under. The option's
        /// return codes differ between commands (0 or 1 for success), so the host goes by
        /// SetHoldoffState(0) alone to know that the step is done.
        /// </summary>
        private async Task<bool> RunLine(string line)
        {
            int hMeasure = MeasureHandle(line);
            if (hMeasure == 0)
                return false;
            int hSeq = Option.GetClassItem(hMeasure, 0, 0);
            Option.ParseCommandString(hMeasure, hSeq, line);
            Holdoff = true;
            Option.RunSequenceMeasurement(hMeasure, line);
            while (Holdoff)
                await Task.Delay(50);
            Option.DestroySeqCmd(hMeasure, hSeq);
            return true;
        }
    }
}
