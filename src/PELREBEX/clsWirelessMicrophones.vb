' Keeps an in-memory list of microphones, each a display name paired with a unique ID, and lets
' callers clear it, fill it, add to it, look up a name and delete by ID. Each method except
' GetWirelessMicrophones logs through the logger passed to the constructor and catches exceptions,
' reporting the outcome as a Boolean. LoadWirelessMicrophoneDestinations and AddWirelessMicrophone
' build identical entries and differ only in their log codes and levels. Neither checks for
' duplicates, so CheckIfDisplayNameExists is the only guard the class offers.
Imports MXLOGGING

Public Class clsWirelessMicrophones

#Region "Member Variables"
    ''' <summary>
    ''' Set once in the constructor; each method except the getter logs through it before any other
    ''' work, so it must not be Nothing.
    ''' </summary>
    Private m_clsMXLogging As MXLOGGING.clsLogging
#End Region

#Region "Sub classes"

    ''' <summary>
    ''' A display name and a unique ID, both Nothing until set.
    ''' </summary>
    Public Class clsMicrophone
#Region "Member Variables"
        Private m_strDisplayName As String
        Private m_strUniqueID As String
#End Region

#Region "Public Properties"
        Public Property DisplayName() As String
            Get
                Return m_strDisplayName
            End Get
            Set(value As String)
                m_strDisplayName = value
            End Set
        End Property

        Public Property UniqueID() As String
            Get
                Return m_strUniqueID
            End Get
            Set(value As String)
                m_strUniqueID = value
            End Set
        End Property

#End Region

    End Class

#End Region


#Region "Member Variables "
    ''' <summary>
    ''' Insertion-ordered store; DeleteWirelessMicrophone acts on the first entry with a matching
    ''' UniqueID, so with a duplicate ID the later entry stays in place.
    ''' </summary>
    Private m_colAvailableMicrophones As New List(Of clsMicrophone)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' MyBase.New runs the Object constructor; the ByRef logger is only read and stored.
    ''' </summary>
    Public Sub New(ByRef r_clsMXLogging As MXLOGGING.clsLogging)
        MyBase.New()
        m_clsMXLogging = r_clsMXLogging
    End Sub
#End Region


#Region "Public Routines"

    ''' <summary>
    ''' Empties the list; the result is False only if something throws.
    ''' </summary>
    Public Function ClearWirelessMicrophones() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920830, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            m_colAvailableMicrophones.Clear()
            m_clsMXLogging.UpdateActivityLog(920831, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920832, "Error Clearing Wireless Microphones " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920833, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends without checking for an existing name or ID, so loading the same source twice
    ''' doubles every entry. The normal path logs at DEBUG level.
    ''' </summary>
    Public Function LoadWirelessMicrophoneDestinations(ByVal v_strDisplayName As String, v_strUniqueID As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920834, "Enter", MXLOGGING.clsLogging.LoggingLevel.DEBUG, MXLOGGING.clsLogging.Action.Diagnostic)
            Dim l_clsMic = New clsMicrophone
            l_clsMic.DisplayName = v_strDisplayName
            l_clsMic.UniqueID = v_strUniqueID
            m_colAvailableMicrophones.Add(l_clsMic)
            m_clsMXLogging.UpdateActivityLog(920835, "Exit", MXLOGGING.clsLogging.LoggingLevel.DEBUG, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920836, "Error Loading Wireless Microphone " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920837, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the internal list itself, so changes made by the caller alter this object's
    ''' microphones.
    ''' </summary>
    Public Function GetWirelessMicrophones() As List(Of clsMicrophone)
        Return m_colAvailableMicrophones
    End Function

    ''' <summary>
    ''' True when any display name equals v_strDisplayName once both are upper-cased, so "Desk Mic"
    ''' matches "DESK MIC". A thrown exception, for instance from ToUpper on a Nothing display name,
    ''' is also reported as True, the same as a match.
    ''' </summary>
    Public Function CheckIfDisplayNameExists(v_strDisplayName As String) As Boolean
        Try
            Dim blnRetval As Boolean = False
            m_clsMXLogging.UpdateActivityLog(920853, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Dim colSearchedList As List(Of clsMicrophone) = m_colAvailableMicrophones.FindAll(Function(microphone) microphone.DisplayName.ToUpper = v_strDisplayName.ToUpper)
            If colSearchedList.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920855, "Error Checking If Wireless Microphone Display Name Exist " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920856, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Builds the same entry as LoadWirelessMicrophoneDestinations but logs at DETAILED_INFO;
    ''' uniqueness depends on the caller checking first.
    ''' </summary>
    Public Function AddWirelessMicrophone(ByVal v_strDisplayName As String, ByVal v_strUniqueID As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920857, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Dim l_clsMic = New clsMicrophone
            l_clsMic.DisplayName = v_strDisplayName
            l_clsMic.UniqueID = v_strUniqueID
            m_colAvailableMicrophones.Add(l_clsMic)
            m_clsMXLogging.UpdateActivityLog(920858, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920859, "Error Adding Wireless Microphone " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920860, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the first microphone with an equal UniqueID and exits at once, because the loop
    ''' bound was fixed before the removal shortened the list. An unknown ID leaves the list
    ''' unchanged and still returns True.
    ''' </summary>
    Public Function DeleteWirelessMicrophone(ByVal v_strUniqueID As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920872, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            For l_intMicrophone As Integer = 0 To m_colAvailableMicrophones.Count - 1 Step 1
                If m_colAvailableMicrophones(l_intMicrophone).UniqueID = v_strUniqueID Then
                    m_colAvailableMicrophones.Remove(m_colAvailableMicrophones(l_intMicrophone))
                    Exit For
                End If
            Next
            m_clsMXLogging.UpdateActivityLog(920873, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920874, "Error Deleting Wireless Microphone " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920875, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

#End Region

End Class
