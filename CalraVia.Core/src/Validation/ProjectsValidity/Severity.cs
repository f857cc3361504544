namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// Weight of a validity item. The parts use two spellings; each meaning has one value.
    /// </summary>
    public enum Severity
    {
        None = 0,
        Warning = 1,
        WARN = Warning,
        Error = 2,
        ERROR = Error,
        Blocking = 3,
        BLOCKING = Blocking
    }
}
