// Stand-in for Microsoft.ClearScript.Windows.VBScriptEngine (Windows-only, not served): runs the statements formatting
// scripts are made of against the host objects: comment lines, Name = expression assignments to host properties and
// calls of host methods, where an expression is a string, number or True/False literal (or vbCrLf, vbLf, ...), a host
// property, a host method call or an & concatenation of these. Anything else raises a ScriptEngineException, as a script error would.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Microsoft.ClearScript.Windows
{
    public class VBScriptEngine : IDisposable
    {
        private readonly List<KeyValuePair<string, object>> m_lstHostObjects = new List<KeyValuePair<string, object>>();
        private readonly List<object> m_lstGlobalMembers = new List<object>();
        private bool m_blnDisposed;

        /// <summary>
        /// The stub only stores HostWindow and nothing here opens a dialog, so OwnerHandle and
        /// EnableModeless are never called.
        /// </summary>
        public IHostWindow HostWindow { get; set; }

        public void AddHostObject(string itemName, HostItemFlags flags, object target)
        {
            m_lstHostObjects.Add(new KeyValuePair<string, object>(itemName, target));
            if ((flags & HostItemFlags.GlobalMembers) != 0) m_lstGlobalMembers.Add(target);
        }

        // Runs the statements one line at a time; returns null, as statements yield no value.
        public string ExecuteCommand(string command)
        {
            if (m_blnDisposed) throw new ObjectDisposedException(GetType().Name);
            string[] astrLines = (command ?? "").Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');
            for (int i = 0; i < astrLines.Length; i++)
            {
                List<string> lstTokens = Tokenize(astrLines[i], i + 1);
                if (lstTokens.Count == 0) continue;
                new Statement(this, lstTokens, i + 1).Run();
            }
            return null;
        }

        public void Dispose()
        {
            m_blnDisposed = true;
            m_lstHostObjects.Clear();
            m_lstGlobalMembers.Clear();
        }

        // Tokens: string literals (kept with their quotes), numbers, names and the symbols ( ) , & = .
        // A ' outside a string, or Rem, starts a comment that runs to the end of the line.
        private static List<string> Tokenize(string v_strLine, int v_intLine)
        {
            var lstTokens = new List<string>();
            int i = 0;
            while (i < v_strLine.Length)
            {
                char c = v_strLine[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '\'') break;
                if (c == '"')
                {
                    var sb = new StringBuilder("\"");
                    i++;
                    while (true)
                    {
                        if (i >= v_strLine.Length) throw ScriptError("Unterminated string constant", v_intLine);
                        if (v_strLine[i] == '"')
                        {
                            if (i + 1 < v_strLine.Length && v_strLine[i + 1] == '"') { sb.Append('"'); i += 2; continue; }
                            i++;
                            break;
                        }
                        sb.Append(v_strLine[i++]);
                    }
                    lstTokens.Add(sb.ToString());
                }
                else if (char.IsDigit(c))
                {
                    int intStart = i;
                    while (i < v_strLine.Length && (char.IsDigit(v_strLine[i]) || v_strLine[i] == '.')) i++;
                    lstTokens.Add(v_strLine.Substring(intStart, i - intStart));
                }
                else if (char.IsLetter(c) || c == '_')
                {
                    // A lone _ is read as a name here, so VBScript's line continuation does not
                    // join lines and such a line fails as a script error.
                    int intStart = i;
                    while (i < v_strLine.Length && (char.IsLetterOrDigit(v_strLine[i]) || v_strLine[i] == '_')) i++;
                    string strName = v_strLine.Substring(intStart, i - intStart);
                    if (lstTokens.Count == 0 && string.Equals(strName, "Rem", StringComparison.OrdinalIgnoreCase)) break;
                    lstTokens.Add(strName);
                }
                else if ("(),&=.".IndexOf(c) >= 0)
                {
                    lstTokens.Add(c.ToString());
                    i++;
                }
                else throw ScriptError("Invalid character", v_intLine);
            }
            return lstTokens;
        }

        private static ScriptEngineException ScriptError(string v_strMessage, int v_intLine, Exception v_exInner = null)
        {
            return new ScriptEngineException("Microsoft VBScript compilation error: " + v_strMessage + " (line " + v_intLine + ")", v_exInner);
        }

        // One line: [Call] member(args) | member args | member = expression, where member is Name or Item.Name.
        private sealed class Statement
        {
            private readonly VBScriptEngine m_objEngine;
            private readonly List<string> m_lstTokens;
            private readonly int m_intLine;
            private int m_intPos;

            public Statement(VBScriptEngine v_objEngine, List<string> v_lstTokens, int v_intLine)
            {
                m_objEngine = v_objEngine;
                m_lstTokens = v_lstTokens;
                m_intLine = v_intLine;
            }

            private string Peek { get { return m_intPos < m_lstTokens.Count ? m_lstTokens[m_intPos] : null; } }

            private string Next()
            {
                if (m_intPos >= m_lstTokens.Count) throw ScriptError("Expected expression", m_intLine);
                return m_lstTokens[m_intPos++];
            }

            private void Expect(string v_strToken)
            {
                if (Peek != v_strToken) throw ScriptError("Expected '" + v_strToken + "'", m_intLine);
                m_intPos++;
            }

            public void Run()
            {
                bool blnCall = string.Equals(Peek, "Call", StringComparison.OrdinalIgnoreCase);
                if (blnCall) m_intPos++;
                object objTarget;
                string strName = ReadMember(out objTarget);
                if (!blnCall && Peek == "=")
                {
                    m_intPos++;
                    object objValue = ReadExpression();
                    EndOfStatement();
                    SetProperty(objTarget, strName, objValue);
                    return;
                }
                List<object> lstArgs;
                // Parentheses around several arguments are accepted in a plain call statement,
                // whereas VBScript gives the compilation error "Cannot use parentheses when
                // calling a Sub".
                if (Peek == "(")
                {
                    lstArgs = ReadArguments();
                }
                else
                {
                    // Call with no argument list is rejected here, although VBScript accepts Call
                    // Name without parentheses.
                    if (blnCall) throw ScriptError("Expected '('", m_intLine);
                    lstArgs = new List<object>();
                    if (Peek != null)
                    {
                        lstArgs.Add(ReadExpression());
                        while (Peek == ",") { m_intPos++; lstArgs.Add(ReadExpression()); }
                    }
                }
                EndOfStatement();
                Invoke(objTarget, strName, lstArgs, true);
            }

            private void EndOfStatement()
            {
                if (Peek != null) throw ScriptError("Expected end of statement", m_intLine);
            }

            // A name, or a host item's name, a dot and a member name. objTarget is Nothing for a global member.
            private string ReadMember(out object r_objTarget)
            {
                string strName = Next();
                if (!IsName(strName)) throw ScriptError("Expected identifier", m_intLine);
                r_objTarget = null;
                if (Peek == ".")
                {
                    m_intPos++;
                    KeyValuePair<string, object> kvpItem = m_objEngine.m_lstHostObjects.FirstOrDefault(k => string.Equals(k.Key, strName, StringComparison.OrdinalIgnoreCase));
                    if (kvpItem.Key == null) throw new ScriptEngineException("Microsoft VBScript runtime error: Object required: '" + strName + "' (line " + m_intLine + ")");
                    r_objTarget = kvpItem.Value;
                    strName = Next();
                    if (!IsName(strName)) throw ScriptError("Expected identifier", m_intLine);
                }
                return strName;
            }

            private static bool IsName(string v_strToken)
            {
                return v_strToken != null && (char.IsLetter(v_strToken[0]) || v_strToken[0] == '_');
            }

            private List<object> ReadArguments()
            {
                var lstArgs = new List<object>();
                Expect("(");
                if (Peek == ")") { m_intPos++; return lstArgs; }
                lstArgs.Add(ReadExpression());
                while (Peek == ",") { m_intPos++; lstArgs.Add(ReadExpression()); }
                Expect(")");
                return lstArgs;
            }

            // term { & term }
            private object ReadExpression()
            {
                object objValue = ReadTerm();
                while (Peek == "&")
                {
                    m_intPos++;
                    objValue = AsString(objValue) + AsString(ReadTerm());
                }
                return objValue;
            }

            private object ReadTerm()
            {
                string strToken = Peek;
                if (strToken == null) throw ScriptError("Expected expression", m_intLine);
                if (strToken[0] == '"') { m_intPos++; return strToken.Substring(1); }
                if (char.IsDigit(strToken[0]))
                {
                    m_intPos++;
                    int intValue;
                    if (int.TryParse(strToken, NumberStyles.None, CultureInfo.InvariantCulture, out intValue)) return intValue;
                    double dblValue;
                    if (double.TryParse(strToken, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out dblValue)) return dblValue;
                    throw ScriptError("Expected expression", m_intLine);
                }
                if (strToken == "(")
                {
                    m_intPos++;
                    object objInner = ReadExpression();
                    Expect(")");
                    return objInner;
                }
                object objConstant;
                if (s_dicConstants.TryGetValue(strToken, out objConstant) && (m_intPos + 1 >= m_lstTokens.Count || m_lstTokens[m_intPos + 1] != "."))
                {
                    m_intPos++;
                    return objConstant;
                }
                object objTarget;
                string strName = ReadMember(out objTarget);
                if (Peek == "(") return Invoke(objTarget, strName, ReadArguments(), false);
                return GetValue(objTarget, strName);
            }

            // The language's literals and string constants, e.g. Formatting.ProcessBeforeEmbedded=True.
            private static readonly Dictionary<string, object> s_dicConstants = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
            {
                { "True", true }, { "False", false }, { "vbCrLf", "\r\n" }, { "vbNewLine", "\r\n" }, { "vbCr", "\r" }, { "vbLf", "\n" }, { "vbTab", "\t" }
            };

            private static string AsString(object v_objValue)
            {
                if (v_objValue == null) return "";
                return Convert.ToString(v_objValue, CultureInfo.CurrentCulture);
            }

            private IEnumerable<object> Targets(object v_objTarget)
            {
                return v_objTarget != null ? new[] { v_objTarget } : m_objEngine.m_lstGlobalMembers.AsEnumerable();
            }

            private const BindingFlags MEMBER_FLAGS = BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase;

            // A host property, or a host method with no parameters called without parentheses.
            private object GetValue(object v_objTarget, string v_strName)
            {
                foreach (object objTarget in Targets(v_objTarget))
                {
                    PropertyInfo pi = objTarget.GetType().GetProperty(v_strName, MEMBER_FLAGS);
                    if (pi != null && pi.CanRead && pi.GetIndexParameters().Length == 0) return HostCall(() => pi.GetValue(objTarget, null));
                }
                return Invoke(v_objTarget, v_strName, new List<object>(), false);
            }

            private void SetProperty(object v_objTarget, string v_strName, object v_objValue)
            {
                foreach (object objTarget in Targets(v_objTarget))
                {
                    PropertyInfo pi = objTarget.GetType().GetProperty(v_strName, MEMBER_FLAGS);
                    if (pi != null && pi.CanWrite && pi.GetIndexParameters().Length == 0)
                    {
                        object objConverted = ConvertTo(v_objValue, pi.PropertyType);
                        HostCall(() => { pi.SetValue(objTarget, objConverted, null); return null; });
                        return;
                    }
                }
                // Without Option Explicit, VBScript would create a script variable on such an
                // assignment, but the stub has no script variables and raises instead.
                throw new ScriptEngineException("Microsoft VBScript runtime error: Variable is undefined: '" + v_strName + "' (line " + m_intLine + ")");
            }

            private object Invoke(object v_objTarget, string v_strName, List<object> v_lstArgs, bool v_blnStatement)
            {
                foreach (object objTarget in Targets(v_objTarget))
                {
                    foreach (MethodInfo mi in objTarget.GetType().GetMethods(MEMBER_FLAGS))
                    {
                        ParameterInfo[] apiParameters = mi.GetParameters();
                        if (!string.Equals(mi.Name, v_strName, StringComparison.OrdinalIgnoreCase) || apiParameters.Length != v_lstArgs.Count) continue;
                        object[] aobjArgs = new object[apiParameters.Length];
                        try
                        {
                            for (int i = 0; i < aobjArgs.Length; i++) aobjArgs[i] = ConvertTo(v_lstArgs[i], apiParameters[i].ParameterType);
                        }
                        catch (ScriptEngineException)
                        {
                            continue;
                        }
                        return HostCall(() => mi.Invoke(objTarget, aobjArgs));
                    }
                }
                // Reading a name that no host object has raises "Variable is undefined" here,
                // whereas VBScript raises it only under Option Explicit and otherwise yields
                // Empty.
                if (!v_blnStatement && v_lstArgs.Count == 0)
                    throw new ScriptEngineException("Microsoft VBScript runtime error: Variable is undefined: '" + v_strName + "' (line " + m_intLine + ")");
                throw new ScriptEngineException("Microsoft VBScript runtime error: Object doesn't support this property or method: '" + v_strName + "' (line " + m_intLine + ")");
            }

            private object HostCall(Func<object> v_fnCall)
            {
                try
                {
                    return v_fnCall();
                }
                catch (TargetInvocationException ex)
                {
                    throw new ScriptEngineException(ex.InnerException.Message, ex.InnerException);
                }
            }

            private object ConvertTo(object v_objValue, Type v_typTarget)
            {
                if (v_typTarget.IsByRef) v_typTarget = v_typTarget.GetElementType();
                if (v_objValue == null || v_typTarget.IsInstanceOfType(v_objValue)) return v_objValue;
                try
                {
                    // Convert.ChangeType turns True into 1, whereas VBScript converts True to -1.
                    return Convert.ChangeType(v_objValue, v_typTarget, CultureInfo.CurrentCulture);
                }
                catch (Exception ex) when (ex is InvalidCastException || ex is FormatException || ex is OverflowException)
                {
                    throw new ScriptEngineException("Microsoft VBScript runtime error: Type mismatch (line " + m_intLine + ")", ex);
                }
            }
        }
    }
}
