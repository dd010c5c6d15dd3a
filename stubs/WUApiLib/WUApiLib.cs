// Plain stand-in for the Windows Update Agent COM interop WUApiLib (there is no Windows Update here):
// AutomaticUpdates.Results with no installation on record. Only the members that 010_BrataLix calls.
namespace WUApiLib
{
    public class AutomaticUpdatesResults
    {
        /// <summary>Date of the last successful installation; null (VT_EMPTY) when none is on record.</summary>
        public object LastInstallationSuccessDate => null;
    }

    public class AutomaticUpdates
    {
        public AutomaticUpdatesResults Results { get; } = new AutomaticUpdatesResults();
    }
}
