/*
 * Lets the user pick either their domain or this machine, list the accounts found in that scope's
 * groups, and confirm one account. Load fills the scope list from WMIClass.GetDomainName and
 * selects its first entry. The search button passes the chosen scope and the filter text to
 * WMIClass.GetUsers and shows one row per account. OK stores the selected row's first column and
 * sets finishSuccess before closing, while Cancel clears the flag; callers read both properties
 * after the form has closed.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace MachineUsers
{
    //
    // This is the Machine Users Form.  Here the user can search through the domain for a specific user.
    //
    public partial class Form1 : Form
    {
        public Form1()
        {
            InitializeComponent();
        }

        private void cmdGetUsers_Click(object sender, EventArgs e)
        {
            // This relies on Form1_Load having already selected an entry.
            string domain = cmbDomain.SelectedItem.ToString();
            // Clearing first makes each search replace the previous rows instead of adding to
            // them.
            lsvGroups.Items.Clear();
            WMIClass wc = new WMIClass();
            List<UserData> users = wc.GetUsers(domain,txtFindUser.Text);
            foreach (UserData ud in users)
            {
                // The first column is the account name that cmdOk_Click reads back through Text,
                // and the second holds the comma-joined group names.
                string[] Values = new string[2] { ud.User, ud.Group };
                ListViewItem v = new ListViewItem(Values);
                lsvGroups.Items.Add(v);
            }
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            // The columns take 70% and 29% of the list width, so a width of 400 gives columns of
            // 280 and 116.
            lsvGroups.Columns[0].Width = (int)(lsvGroups.Width * .7);
            lsvGroups.Columns[1].Width = (int)(lsvGroups.Width * .29);
            txtComputer.Text = Environment.MachineName;
            txtDomain.Text = Environment.UserDomainName;
            WMIClass wc = new WMIClass();
            List<string> sList = wc.GetDomainName();
            foreach (string s in sList)
            {
                cmbDomain.Items.Add(s);
            }
            // Index 0 is the user's domain, because GetDomainName adds it before the machine name.
            cmbDomain.SelectedIndex = 0;
        }

        private bool m_FinishSuccess = false;
        public bool finishSuccess
        {
            get
            {
                return m_FinishSuccess;
            }
        }

        private string m_SelectedUser;
        public string SelectedUser
        {
            get
            {
                return m_SelectedUser;
            }
        }

        private void cmdOk_Click(object sender, EventArgs e)
        {
            if (lsvGroups.SelectedItems.Count == 0)
            {
                MessageBox.Show("You must select an active user in order to proceed!!!", "No Active User", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return;
            }
            // Set after the selection check, so a rejected OK followed by closing the window
            // does not report success.
            m_FinishSuccess = true;
            m_SelectedUser = lsvGroups.SelectedItems[0].Text;
            Close();
        }

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            // Clearing the flag here keeps finishSuccess false even after an earlier OK attempt.
            m_FinishSuccess = false;
            Close();
        }
    }
}
