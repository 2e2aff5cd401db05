namespace LHAdmin.AppStatus
{
    /// <summary>
    /// Detail of the outcome, written as its number to ActionStatus.xml's DetailCode (0 is written as "").
    /// </summary>
    public enum DetailCodeEnum
    {
        NotSetForSuccess = 0,
        ParameterNotSupported,
        NoParameters,
        GARRIRAOrUpdaterRunning,
        LHAdminAlreadyRunning,
        DORDALIONotInstalled,
        RebootPending_DORDALIOInstallUpgrade,
        RebootPending_HPSoftpaqInstall,
        RebootPending_Tuneup
    }
}
