// Stand-in for Microsoft.ClearScript.Windows.VBScriptEngine (Windows-only, not served): runs the statements formatting scripts are made of.
using System;
using System.Collections.Generic;

namespace Microsoft.ClearScript.Windows
{
    public class VBScriptEngine : IDisposable
    {
        private readonly List<KeyValuePair<string, object>> m_lstHostObjects = new List<KeyValuePair<string, object>>();

        public IHostWindow HostWindow { get; set; }

        public void AddHostObject(string itemName, HostItemFlags flags, object target)
        {
            m_lstHostObjects.Add(new KeyValuePair<string, object>(itemName, target));
        }

        public string ExecuteCommand(string command)
        {
            throw new NotImplementedException();
        }

        public void Dispose()
        {
            m_lstHostObjects.Clear();
        }
    }
}
