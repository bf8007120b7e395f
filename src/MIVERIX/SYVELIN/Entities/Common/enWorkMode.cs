namespace MIVERIX.SYVELIN.Entities.Common
{
    /// <summary>
    /// The work mode of a maintenance screen, sent as the int WM query value (0 when missing):
    /// New opens the single-record screen on a record not saved yet.
    /// </summary>
    public enum enWorkMode
    {
        Edit = 0,
        New = 1
    }
}
