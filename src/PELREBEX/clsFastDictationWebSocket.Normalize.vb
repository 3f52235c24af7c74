' Converts text to a lowercase, spelled-out form: digits become words, underscores and hyphens
' become spaces, apostrophes are dropped, and space runs are shortened.
Imports MXLOGGING
Imports WebSocket4Net
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.V8

Partial Public Class clsFastDictationWebSocket

    Private Function Normalize(ByVal v_strText As String) As String

        ' Each digit is padded with spaces so adjacent digits become separate words, e.g. "12"
        ' gives " one  two ".
        v_strText = v_strText.Replace("0", " zero ")
        v_strText = v_strText.Replace("1", " one ")
        v_strText = v_strText.Replace("2", " two ")
        v_strText = v_strText.Replace("3", " three ")
        v_strText = v_strText.Replace("4", " four ")
        v_strText = v_strText.Replace("5", " five ")
        v_strText = v_strText.Replace("6", " six ")
        v_strText = v_strText.Replace("7", " seven ")
        v_strText = v_strText.Replace("8", " eight ")
        v_strText = v_strText.Replace("9", " nine ")
        v_strText = v_strText.Replace("_", " ")
        v_strText = v_strText.Replace("-", " ")
        v_strText = v_strText.Replace("'", "")
        ' Longer runs are replaced first; e.g. "Room-12" becomes "Room  one  two " and then "Room
        ' one two ".
        v_strText = v_strText.Replace("      ", " ")
        v_strText = v_strText.Replace("     ", " ")
        v_strText = v_strText.Replace("    ", " ")
        v_strText = v_strText.Replace("   ", " ")
        v_strText = v_strText.Replace("  ", " ")
        v_strText = v_strText.ToLower
        ' Only trailing whitespace is removed, so a leading digit keeps a leading space: "7up"
        ' becomes " seven up".
        v_strText = v_strText.TrimEnd

        Return v_strText
    End Function
End Class
