' Keeps an in-memory list of vocabulary entries, each pairing a written form with a sounds-like
' form, an ID string and a category, and offers load, add, modify, delete, lookup and clear
' operations on it. Each public method except GetVocabularies logs through the logger handed to
' the constructor and catches exceptions, turning them into a Boolean result instead of
' rethrowing. Entries can be added with an empty ID: CheckIfAnyVocabularyHaveMissingID detects
' them, and UpdateVocabularyID later stamps an ID onto the first one whose forms match.
' ModifyVocabulary and DeleteVocabulary find entries by ID, while the CheckIf functions compare
' forms with both sides upper-cased.
Imports MXLOGGING

Public Class clsVocabularies
#Region "Member Variables"
    ''' <summary>
    ''' Entries are kept in insertion order, and the lookups by ID or by form stop at the first
    ''' match, so with duplicate IDs or forms the later entries are never reached by
    ''' ModifyVocabulary, DeleteVocabulary or UpdateVocabularyID.
    ''' </summary>
    Private m_colVocabulary As New List(Of clsVocabulary)
    ''' <summary>
    ''' Set once by the constructor; each method except GetVocabularies calls it before doing any
    ''' other work, so it has to be set before any of them is used.
    ''' </summary>
    Private m_clsMXLogging As MXLOGGING.clsLogging

#End Region

#Region "Public Structures"
    ''' <summary>
    ''' String constants for the category values; LoadVocabulary sets IsUser only when the category
    ''' equals USER, and AddVocabulary always stores USER.
    ''' </summary>
    Public Structure VocabularyCategory
        Public Const USER As String = "User"
        Public Const ORGANIZATION As String = "Organization"
    End Structure
#End Region

    ''' <summary>
    ''' One vocabulary entry. ID, WrittenForm and SoundsLike start as empty strings, while
    ''' SentenceModel and Category start as Nothing; no method of clsVocabularies sets
    ''' SentenceModel.
    ''' </summary>
    Public Class clsVocabulary
#Region "Member Variables "
        Private m_strSentenceModel As String
        Private m_strCategory As String
        ''' <summary>
        ''' An empty ID marks an entry still awaiting one; CheckIfAnyVocabularyHaveMissingID and
        ''' UpdateVocabularyID both test for it.
        ''' </summary>
        Private m_strID As String = ""
        Private m_strWrittenForm As String = ""
        Private m_strSoundsLike As String = ""
        ''' <summary>
        ''' LoadVocabulary and AddVocabulary keep this in step with Category, but the two setters
        ''' are independent, so assigning them directly can make them disagree.
        ''' </summary>
        Private m_blnIsUser As Boolean
#End Region

#Region "Public Properities"

        Public Property SentenceModel() As String
            Get
                Return m_strSentenceModel
            End Get
            Set(value As String)
                m_strSentenceModel = value
            End Set
        End Property

        Public Property Category() As String
            Get
                Return m_strCategory
            End Get
            Set(value As String)
                m_strCategory = value
            End Set
        End Property

        Public Property ID() As String
            Get
                Return m_strID
            End Get
            Set(value As String)
                m_strID = value
            End Set
        End Property

        Public Property WrittenForm() As String
            Get
                Return m_strWrittenForm
            End Get
            Set(value As String)
                m_strWrittenForm = value
            End Set
        End Property

        Public Property SoundsLike() As String
            Get
                Return m_strSoundsLike
            End Get
            Set(value As String)
                m_strSoundsLike = value
            End Set
        End Property

        Public Property IsUser() As Boolean
            Get
                Return m_blnIsUser
            End Get
            Set(value As Boolean)
                m_blnIsUser = value
            End Set
        End Property
#End Region
    End Class


#Region "Constructors"
    ''' <summary>
    ''' Stores the shared logger; the ByRef parameter is only read, so the caller's variable is left
    ''' unchanged.
    ''' </summary>
    Public Sub New(ByRef r_clsMXLogging As MXLOGGING.clsLogging)
        m_clsMXLogging = r_clsMXLogging
    End Sub
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Removes every entry; returns True on success and False if anything throws, including the
    ''' logging calls.
    ''' </summary>
    Public Function ClearVocabularies() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920670, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            m_colVocabulary.Clear()
            m_clsMXLogging.UpdateActivityLog(920671, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920672, "Error Clearing Vocabularies " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920673, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans in order and returns True at the first entry whose ID equals the empty string; under
    ''' VB string comparison an ID of Nothing counts as empty too. An empty list, a list where every
    ''' entry has an ID, and an exception all give False.
    ''' </summary>
    Public Function CheckIfAnyVocabularyHaveMissingID() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920769, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            For Each vocabulary As clsVocabulary In m_colVocabulary
                If vocabulary.ID = "" Then
                    m_clsMXLogging.UpdateActivityLog(920770, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
                    Return True
                End If
            Next
            m_clsMXLogging.UpdateActivityLog(920771, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920772, "Error checking Vocabularies for no ID " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920773, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assigns v_strVocabularyID to the first entry that still has an empty ID and whose
    ''' WrittenForm and SoundsLike equal the arguments, then stops. For example, after
    ''' AddVocabulary("", "Dr.", "doctor"), a call with ("17", "Dr.", "doctor", ...) sets that
    ''' entry's ID to "17". An entry that already has an ID is never overwritten. When nothing
    ''' matches, nothing changes and the result is still True; False comes only from an exception.
    ''' </summary>
    Public Function UpdateVocabularyID(ByVal v_strVocabularyID As String, ByVal v_strWrittenForm As String, ByVal v_strSoundsLike As String, ByVal v_strCategory As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920774, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            For Each vocabulary As clsVocabulary In m_colVocabulary
                If vocabulary.ID = "" Then
                    ' Unlike the CheckIf functions, these comparisons do not upper-case either
                    ' side.
                    If vocabulary.WrittenForm = v_strWrittenForm And vocabulary.SoundsLike = v_strSoundsLike Then
                        vocabulary.ID = v_strVocabularyID
                        Exit For
                    End If
                End If
            Next
            m_clsMXLogging.UpdateActivityLog(920775, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920776, "Error updating Vocabularies with no ID " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920777, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends an entry built from all four values without checking for duplicates, so loading the
    ''' same data twice yields two entries.
    ''' </summary>
    Public Function LoadVocabulary(ByVal v_strVocabularyID As String, ByVal v_strWrittenForm As String, ByVal v_strSoundsLike As String, ByVal v_strCategory As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920674, "Enter" & ": " & "WrittenForm:=" & v_strWrittenForm & ", SoundsLike:=" & v_strSoundsLike & ", Category:=" & v_strCategory, MXLOGGING.clsLogging.LoggingLevel.DEBUG, MXLOGGING.clsLogging.Action.Diagnostic)
            Dim l_clsVocabulary = New clsVocabulary
            l_clsVocabulary.ID = v_strVocabularyID
            l_clsVocabulary.WrittenForm = v_strWrittenForm
            l_clsVocabulary.SoundsLike = v_strSoundsLike
            l_clsVocabulary.Category = v_strCategory
            ' IsUser is True only when the category equals the USER constant; "Organization", an
            ' empty string or Nothing each give False.
            If v_strCategory = VocabularyCategory.USER Then
                l_clsVocabulary.IsUser = True
            Else
                l_clsVocabulary.IsUser = False
            End If
            m_colVocabulary.Add(l_clsVocabulary)
            m_clsMXLogging.UpdateActivityLog(920675, "Exit", MXLOGGING.clsLogging.LoggingLevel.FUNCTION_TO_FUNCTION_CALLS, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920676, "Error Loading Vocabulary " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920677, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one entry's WrittenForm equals v_strWrittenForm once both are
    ''' upper-cased, so "dr." matches "DR.". If ToUpper throws, for instance because an entry's
    ''' WrittenForm is Nothing, the catch returns True as well, the same answer as a match.
    ''' </summary>
    Public Function CheckIfWrittenFormExists(v_strWrittenForm As String) As Boolean
        Try
            Dim blnRetval As Boolean = False
            m_clsMXLogging.UpdateActivityLog(920678, "Enter", MXLOGGING.clsLogging.LoggingLevel.FUNCTION_TO_FUNCTION_CALLS, MXLOGGING.clsLogging.Action.Diagnostic)
            ' An empty vocabulary yields an empty result list and therefore False.
            Dim colSearchedList As List(Of clsVocabulary) = m_colVocabulary.FindAll(Function(vocabulary) vocabulary.WrittenForm.ToUpper = v_strWrittenForm.ToUpper)
            If colSearchedList.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920680, "Error Checking If Written Form Exist " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920681, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' True only when a single entry matches both the written and the sounds-like form, each
    ''' compared upper-cased. With an entry ("Dr.", "doctor"), the pair ("DR.", "Doctor") gives
    ''' True, while ("Dr.", "dokter") passes the first search, fails the second and gives False. As
    ''' in CheckIfWrittenFormExists, an exception is reported as True.
    ''' </summary>
    Public Function CheckIfFullFormExists(v_strWrittenForm As String, v_strSoundsLike As String) As Boolean
        Try
            Dim blnRetval As Boolean = False
            m_clsMXLogging.UpdateActivityLog(922193, "Enter", MXLOGGING.clsLogging.LoggingLevel.FUNCTION_TO_FUNCTION_CALLS, MXLOGGING.clsLogging.Action.Diagnostic)
            Dim colSearchedList1 As List(Of clsVocabulary) = m_colVocabulary.FindAll(Function(vocabulary As clsVocabulary) vocabulary.WrittenForm.ToUpper = v_strWrittenForm.ToUpper)
            If colSearchedList1.Count > 0 Then
                ' The written-form test is repeated next to the sounds-like test so that both must
                ' hold on the same entry; a sounds-like match on a different entry does not count.
                Dim colSearchedList2 As List(Of clsVocabulary) = m_colVocabulary.FindAll(Function(vocabulary As clsVocabulary) (vocabulary.SoundsLike.ToUpper = v_strSoundsLike.ToUpper) And vocabulary.WrittenForm.ToUpper = v_strWrittenForm.ToUpper)
                If colSearchedList2.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921509, "Error Checking If Word Exists " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(921511, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Appends a user-category entry with IsUser set. Unlike LoadVocabulary it takes no category,
    ''' and it does not look for an existing ID or form, so duplicates are avoided only if the
    ''' caller checks first with the CheckIf functions.
    ''' </summary>
    Public Function AddVocabulary(ByVal v_strVocabularyID As String, ByVal v_strWrittenForm As String, ByVal v_strSoundsLike As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920682, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Dim l_clsVocabulary = New clsVocabulary
            l_clsVocabulary.ID = v_strVocabularyID
            l_clsVocabulary.WrittenForm = v_strWrittenForm
            l_clsVocabulary.SoundsLike = v_strSoundsLike
            l_clsVocabulary.Category = VocabularyCategory.USER
            l_clsVocabulary.IsUser = True
            m_colVocabulary.Add(l_clsVocabulary)
            m_clsMXLogging.UpdateActivityLog(920683, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920684, "Error Adding Vocabulary " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920685, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites WrittenForm and SoundsLike on the first entry whose ID equals v_strVocabularyID
    ''' and leaves its ID and category unchanged. An unknown ID changes nothing and still returns
    ''' True, and an empty ID targets the first entry still awaiting one.
    ''' </summary>
    Public Function ModifyVocabulary(ByVal v_strVocabularyID As String, ByVal v_strWrittenForm As String, ByVal v_strSoundsLike As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920686, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            For l_intVocabulary As Integer = 0 To m_colVocabulary.Count - 1 Step 1
                If m_colVocabulary(l_intVocabulary).ID = v_strVocabularyID Then
                    m_colVocabulary(l_intVocabulary).WrittenForm = v_strWrittenForm
                    m_colVocabulary(l_intVocabulary).SoundsLike = v_strSoundsLike
                    Exit For
                End If
            Next
            m_clsMXLogging.UpdateActivityLog(920687, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920688, "Error Modifying Vocabulary " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920689, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the first entry with the given ID. Exit For right after Remove is needed
    ''' because the loop bound was fixed before the list shrank, so continuing would index past its
    ''' end. An unknown ID returns True with no change.
    ''' </summary>
    Public Function DeleteVocabulary(ByVal v_strVocabularyID As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920690, "Enter", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            For l_intVocabulary As Integer = 0 To m_colVocabulary.Count - 1 Step 1
                If m_colVocabulary(l_intVocabulary).ID = v_strVocabularyID Then
                    m_colVocabulary.Remove(m_colVocabulary(l_intVocabulary))
                    Exit For
                End If
            Next
            m_clsMXLogging.UpdateActivityLog(920691, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920692, "Error Deleting Vocabulary " & ex.Message.ToString, MXLOGGING.clsLogging.LoggingLevel.ERR, ex, MXLOGGING.clsLogging.Action.Diagnostic)
            m_clsMXLogging.UpdateActivityLog(920693, "Exit", MXLOGGING.clsLogging.LoggingLevel.DETAILED_INFO, MXLOGGING.clsLogging.Action.Diagnostic)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the internal list itself, not a copy, so additions or removals made by the caller
    ''' change this object's contents directly.
    ''' </summary>
    Public Function GetVocabularies() As List(Of clsVocabulary)
        Return m_colVocabulary
    End Function
#End Region

End Class
