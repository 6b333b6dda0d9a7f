namespace ValtaNix
{
    /// <summary>
    /// The host's modules an integrator can start with Launcher.LaunchPelneroApp.
    /// </summary>
    public enum EModules
    {
        Ledger,
        Office,
        FamilyFile,
        ApptBook,
        IpmsCentral,
        Chart,
        AutoAttach,
        Enews,
        Tracking,
        Log,
        TxPlanner,
        Perio,
        Presenter,
        DocumentCenter,
        QuickLaunch,
        Questionnaire
    }
}
