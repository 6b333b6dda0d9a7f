/*
 * Lists the modes for creating an error log file; Undefined is -1, below Disabled at 0.
 */
using System.Windows.Forms;

namespace Rallato.Shared.Nondb
{
    public enum EErrorLogEnableStates
    {
        Undefined = -1,
        Disabled = 0,
        CreateLogFileOnce = 1,
        AlwaysCreateLogFile = 2,
        AlwaysCreateLogFileAutoFlush = 3,
    }
}
