namespace MIVERIX.Web.ScreenEntity
{
    /// <summary>
    /// The WM query values of the single-record screen (ScreenEntityPage). Without WM (0) the
    /// record is loaded with its data; EditMode gives the bare legend for a new record (the value
    /// of enWorkMode.New); AddMode copies a record into a new one.
    /// </summary>
    public enum AvailableWorkMode
    {
        EntitySingle_EditMode = 1,
        EntitySingle_AddMode = 2
    }
}
