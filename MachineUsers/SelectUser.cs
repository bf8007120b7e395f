namespace MachineUsers
{
    //
    // This is the general utility wrapper class that we use to create a dialog, collect the data from the dialog along with some flags,
    // then return it to the caller so that it can be used for whatever reasons.
    //
    public class SelectUser
    {
        private string m_user;
        private bool m_FinishSuccess;

        /// <summary>
        /// Blocks until the dialog closes, then copies its outcome and disposes the dialog.
        /// finishSuccess is true only when OK was pressed with a user selected.
        /// </summary>
        public void GetUser()
        {
            Form1 f = new Form1();
            f.ShowDialog();
            m_FinishSuccess = f.finishSuccess;
            m_user = f.SelectedUser;
            f.Dispose();
        }

        public string User
        {
            get
            {
                return m_user;
            }
        }

        public bool finishSuccess
        {
            get
            {
                return m_FinishSuccess;
            }
        }

    }
}
