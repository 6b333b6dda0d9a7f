namespace Rallato.Shared.Nondb
{
    /// <summary>
    /// Dialog that supports an abort button.
    /// </summary>
    public interface IAbortDlg
    {
        /// <summary>
        /// Prepares the dialog for a new run of NumberOfCycles steps under the given title.
        /// </summary>
        void ResetAbortDlg(int NumberOfCycles, string title);
        void UpdateStatus(string status);
        bool UserAborted();
        void CloseDialog();
    }
}
