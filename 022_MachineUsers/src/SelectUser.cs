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
        /// Blocks until the dialog closes, then copies its outcome. User can be null even when
        /// finishSuccess is true, so callers should check both.
        /// </summary>
        public void GetUser()
        {
            Form1 f = new Form1();
            f.ShowDialog();
            m_FinishSuccess = f.finishSuccess;
            m_user = f.SelectedUser;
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
