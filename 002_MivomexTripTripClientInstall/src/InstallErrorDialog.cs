using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Mivomex.Trip.TripClient.Install
{
    /// <summary>
    /// Lists error log entries, level and message, and shows the details of the selected entry.
    /// It is modal and top-most, so it stays over the installer's own windows until it is closed.
    /// </summary>
    public class InstallErrorDialog : Form
    {
        private ListView entryList = new ListView();
        private RichTextBox detailsBox = new RichTextBox();
        private FlowLayoutPanel buttonPanel = new FlowLayoutPanel();
        private Button closeButton = new Button();
        private List<ErrorLog.Entry> entries;

        public InstallErrorDialog()
        {
            entryList.Dock = DockStyle.Top;
            entryList.Height = 150;
            entryList.View = View.Details;
            entryList.FullRowSelect = true;
            entryList.MultiSelect = false;
            entryList.HideSelection = false;
            entryList.Columns.Add("Level", 90);
            entryList.Columns.Add("Message", 520);
            entryList.SelectedIndexChanged += new EventHandler(entryList_SelectedIndexChanged);

            detailsBox.Dock = DockStyle.Fill;
            detailsBox.ReadOnly = true;

            closeButton.Text = "Close";
            closeButton.DialogResult = DialogResult.OK;
            buttonPanel.Dock = DockStyle.Bottom;
            buttonPanel.Height = 35;
            buttonPanel.FlowDirection = FlowDirection.RightToLeft;
            buttonPanel.Controls.Add(closeButton);

            // Docked controls are laid out from the last added, so the list and the button row
            // take their edges first and the details fill the rest.
            Controls.Add(detailsBox);
            Controls.Add(entryList);
            Controls.Add(buttonPanel);

            Text = "TRIPclient Installation";
            ClientSize = new System.Drawing.Size(640, 440);
            StartPosition = FormStartPosition.CenterScreen;
            AcceptButton = closeButton;
            CancelButton = closeButton;
            TopMost = true;
        }

        /// <summary>
        /// Shows the entries modally, the first one selected, and returns once the dialog is closed.
        /// </summary>
        public void ShowErrorLog(List<ErrorLog.Entry> entries)
        {
            this.entries = entries;
            foreach (ErrorLog.Entry entry in entries)
                entryList.Items.Add(new ListViewItem(new string[] { entry.Level.ToString(), entry.Message }));
            if (entryList.Items.Count > 0)
                entryList.Items[0].Selected = true;

            ShowDialog();
            Dispose();
        }

        private void entryList_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (entryList.SelectedIndices.Count > 0)
                detailsBox.Rtf = entries[entryList.SelectedIndices[0]].DetailsAsRTF;
        }
    }
}
