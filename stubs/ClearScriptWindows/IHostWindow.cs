// Stand-in for Microsoft.ClearScript.Windows.IHostWindow (Windows-only, not served): the window a script engine's dialogs belong to.
using System;

namespace Microsoft.ClearScript.Windows
{
    public interface IHostWindow
    {
        IntPtr OwnerHandle { get; }
        void EnableModeless(bool enable);
    }
}
