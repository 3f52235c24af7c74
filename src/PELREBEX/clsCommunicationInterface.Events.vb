Option Strict On
Option Explicit On
Imports System.Net.Sockets
Imports MXLOGGING
Imports System.Threading
Imports RALDEREN
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft.Json.Linq
Imports System.Timers

Partial Public Class clsCommunicationInterface

#Region "Events"

    'Real Time Dictation events

    'Fast Dictation Events

#End Region 'Events

End Class
