namespace IS2000
{
    /// <summary>
    /// Default relay state of an output line (field 5 of a 111 command-file line).
    /// </summary>
    public enum RelayType : int
    {
        NormallyOpen = 0,
        NormallyClosed = 1,
        LockFormC = 2,
        Siren = 3
    }

    /// <summary>
    /// controllers.dialect: download and add-on panels count two doors, enterprise panels one.
    /// </summary>
    public enum ControllerDialect : int
    {
        DownloadDialect = 0,
        EnterpriseDialect = 1,
        AddOnDialect = 2
    }
}
