/*
 * Callback carrying a controller's URI and whether it is connected.
 */
using System;

namespace SyteDex.Managers
{
    public delegate void AccessControllerConnectedStateChange(Uri uri, Boolean connected);
}
