/*
 * Tests account listing and user picking against real operating system accounts. The listing test
 * creates two groups and a user with the system tools, reads the users through WMIClass.GetUsers
 * with and without a filter, and always removes the accounts afterwards. The two dialog tests call
 * the modal SelectUser.GetUser and steer its Form1 window from a Windows Forms timer, whose ticks
 * run inside that window's message loop. They then check finishSuccess and User once GetUser has
 * returned.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Forms;
using MachineUsers;
using Xunit;

namespace MachineUsers.Tests
{
    public class MachineUsersTests
    {
        /// <summary>
        /// Starts the command directly, without the shell, and blocks until it ends. Any nonzero
        /// exit code fails the test, so account setup and cleanup need rights to add and delete
        /// users and groups.
        /// </summary>
        private static void Run(string file, string args)
        {
            Process p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false });
            p.WaitForExit();
            Assert.Equal(0, p.ExitCode);
        }

        [Fact]
        public void GetUsersListsAUserWithItsGroupsAndTheFilterNarrowsTheList()
        {
            Run("groupadd", "mutgrpa");
            Run("groupadd", "mutgrpb");
            // With -M no home directory is made and with -N no group named after the user, so
            // mutgrpa is the primary group and mutgrpb a supplementary one. The expected Group
            // text lists them in that order, joined by a comma and a space.
            Run("useradd", "-M -N -g mutgrpa -G mutgrpb mutuser");
            try
            {
                string domain = Environment.MachineName;
                // An empty filter should list every user of the machine's domain, which is the
                // baseline the filtered count is compared with.
                List<UserData> all = new WMIClass().GetUsers(domain, "");
                UserData u = all.Find(x => x.User == "mutuser");
                Assert.NotNull(u);
                Assert.Equal("mutgrpa, mutgrpb", u.Group);

                // The filter is given in upper case, yet every result must contain lower-case
                // "mutus". This makes the test require a case-insensitive substring match that
                // still leaves out some users.
                List<UserData> found = new WMIClass().GetUsers(domain, "MUTUS");
                Assert.True(found.Count < all.Count);
                Assert.Contains(found, x => x.User == "mutuser");
                Assert.All(found, x => Assert.Contains("mutus", x.User));
            }
            finally
            {
                // The user is deleted before its groups, because groupdel refuses to remove a
                // group that is still an existing user's primary group.
                Run("userdel", "mutuser");
                Run("groupdel", "mutgrpb");
                Run("groupdel", "mutgrpa");
            }
        }

        [Fact]
        public void DialogReturnsTheSelectedUser()
        {
            // Drives the modal dialog from a timer on its own message loop: search "root", select it, OK.
            Timer t = new Timer();
            // Ticks every 500 ms run on the UI thread inside the modal loop that GetUser starts,
            // so polling Application.OpenForms finds the dialog once it is shown.
            t.Interval = 500;
            t.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                {
                    // Skips other forms, and also skips Form1 until it is visible, so the controls
                    // are not driven before the dialog is up.
                    if (!(f is Form1) || !f.Visible)
                        continue;
                    // Stopped first, so later ticks cannot repeat the search and selection while
                    // the clicks below are still running.
                    t.Stop();
                    f.Controls.Find("txtFindUser", true)[0].Text = "root";
                    ((Button)f.Controls.Find("cmdGetUsers", true)[0]).PerformClick();
                    // The search click has filled lsvGroups by now. Only the row whose text is
                    // "root" is left selected, and then OK is pressed.
                    ListView lsv = (ListView)f.Controls.Find("lsvGroups", true)[0];
                    foreach (ListViewItem item in lsv.Items)
                        item.Selected = item.Text == "root";
                    ((Button)f.Controls.Find("cmdOk", true)[0]).PerformClick();
                    return;
                }
            };
            t.Start();

            SelectUser s = new SelectUser();
            s.GetUser();
            // Reached only after the dialog has closed and GetUser has returned, so the timer is
            // no longer needed.
            t.Dispose();

            Assert.True(s.finishSuccess);
            Assert.Equal("root", s.User);
        }

        [Fact]
        public void DialogClosedAfterOkWithoutSelectionReportsNoSuccess()
        {
            // OK with no row selected, the warning dismissed, then the window closed. The click is
            // posted, so the timer keeps ticking while the warning's own loop runs.
            int step = 0;
            Timer t = new Timer();
            t.Interval = 500;
            t.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                {
                    if (step == 0 && f is Form1 && f.Visible)
                    {
                        step = 1;
                        Button ok = (Button)f.Controls.Find("cmdOk", true)[0];
                        f.BeginInvoke((MethodInvoker)delegate { ok.PerformClick(); });
                        return;
                    }
                    if (step == 1 && !(f is Form1) && f.Visible)
                    {
                        step = 2;
                        f.Close();
                        return;
                    }
                    if (step == 2 && f is Form1)
                    {
                        t.Stop();
                        f.Close();
                        return;
                    }
                }
            };
            t.Start();

            SelectUser s = new SelectUser();
            s.GetUser();
            t.Dispose();

            Assert.Equal(2, step);
            Assert.False(s.finishSuccess);
            Assert.Null(s.User);
        }
    }
}
