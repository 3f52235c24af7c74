' Keeps an in-memory list of substitution entries, each pairing a written form with a spoken form
' plus an ID, category, type and description, and offers load, add, modify, delete, clear and
' lookup over that one list. Load and Add both append without checking for duplicates. Modify and
' Delete find an entry by exact, case-sensitive ID and act on the first match only. The existence
' checks compare forms case-insensitively. Every method except GetSubstitutions wraps its work in
' Try/Catch, logs through the logger given to the constructor, and reports the outcome as a
' Boolean instead of throwing.
Option Explicit On

Imports MXLOGGING

Public Class clsSubstitutions

    ''' <summary>
    ''' The single store that every method shares. List order is insertion order, and that order
    ''' decides which entry counts as the first match for an ID.
    ''' </summary>
    Private m_colSubstitutions As New List(Of clsSubstitution)

    Private m_clsMXLogging As clsLogging

    Public Const SPOKEN_FORM_TEXT_LIMIT As Short = 764
    Public Const WRITTEN_FORM_TEXT_LIMIT As Short = 1024

    Public Const LITERAL_SPECIAL_CHARACTERS = ".-:+'"

    ''' <summary>
    ''' A Nothing logger makes the first logging call throw inside Try, and the Catch blocks log
    ''' through the same object, so the exception would escape every method.
    ''' </summary>
    Public Sub New(ByRef r_clsMXLogging As clsLogging)
        m_clsMXLogging = r_clsMXLogging
    End Sub

    ''' <summary>
    ''' Appends an entry with the category taken as given, unlike AddSubstitution, which forces the
    ''' user category. It returns True once the entry is appended, and a repeated ID or form is
    ''' added again rather than rejected.
    ''' </summary>
    Public Function LoadSubstitution(ByVal v_strID As String, ByVal v_strCategory As String,
                                     ByVal v_strType As String, ByVal v_strDescription As String,
                                     ByVal v_strWrittenForm As String, ByVal v_strSpokenForm As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920052, "Enter:, WrittenForm:=" & GenReplace(v_strWrittenForm, "error", "<err>") & ", SpokenForm:=" & v_strSpokenForm & ", Category:=" & v_strCategory & ", Type:=" & v_strType, 4, 4)

            Dim Sub_clsSubstitution As New clsSubstitution

            Sub_clsSubstitution.ID = v_strID
            Sub_clsSubstitution.Category = v_strCategory
            Sub_clsSubstitution.Type = v_strType
            Sub_clsSubstitution.Description = v_strDescription
            Sub_clsSubstitution.WrittenForm = v_strWrittenForm
            Sub_clsSubstitution.SpokenForm = v_strSpokenForm

            m_colSubstitutions.Add(Sub_clsSubstitution)

            m_clsMXLogging.UpdateActivityLog(920053, "Exit", 5, 4)

            Return True
        Catch ex As Exception

            m_clsMXLogging.UpdateActivityLog(920054, "Error Loading Substitution " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920460, "Exit", 3, 4)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any entry's spoken form equals the argument ignoring case, because both
    ''' sides are upper-cased before comparing; for example, a stored "ASAP" matches "asap".
    ''' </summary>
    Public Function CheckIfSpokenFormExists(ByVal v_strSpokenForm As String) As Boolean
        Try
            Dim blnFound As Boolean = False

            m_clsMXLogging.UpdateActivityLog(920063, "Enter", 3, 4)

            ' A Nothing spoken form, whether on a stored entry or in the argument, makes ToUpper
            ' throw, and control goes to the Catch.
            Dim colFoundSubstitutions = m_colSubstitutions.FindAll(Function(p) p.SpokenForm.ToUpper() = v_strSpokenForm.ToUpper())

            If colFoundSubstitutions.Count > 0 Then
                Return True
            End If

            Return False

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920065, "Error Checking If Spoken Form Exist " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920461, "Exit", 3, 4)

            ' On error the form is reported as existing, so a failed check reads the same as a
            ' found match.
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Works like the spoken-form check but on WrittenForm: it compares with case-insensitive
    ''' equality and also returns True on any exception.
    ''' </summary>
    Public Function CheckIfWrittenFormExists(ByVal v_strWrittenForm As String) As Boolean
        Try
            Dim blnFound As Boolean = False

            m_clsMXLogging.UpdateActivityLog(920066, "Enter", 3, 4)

            Dim colFoundSubstitutions = m_colSubstitutions.FindAll(Function(p) p.WrittenForm.ToUpper() = v_strWrittenForm.ToUpper())

            If colFoundSubstitutions.Count > 0 Then
                Return True
            End If

            Return False

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920068, "Error Checking If Written Form Exist " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920462, "Exit", 3, 4)

            Return True
        End Try
    End Function

    ''' <summary>
    ''' Creates a user entry. The category is always set to SubstitutionCategory.USER ("User"),
    ''' whatever the caller intended, and the supplied ID is stored as is without a uniqueness
    ''' check.
    ''' </summary>
    Public Function AddSubstitution(ByVal v_strID As String, ByVal v_strWrittenForm As String, ByVal v_strSpokenForm As String, ByVal v_strDescription As String, ByVal v_strType As String) As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920072, "Enter", 3, 4)

            Dim Sub_clsSubstitution As New clsSubstitution

            Sub_clsSubstitution.ID = v_strID
            Sub_clsSubstitution.Category = SubstitutionCategory.USER
            Sub_clsSubstitution.Type = v_strType
            Sub_clsSubstitution.Description = v_strDescription
            Sub_clsSubstitution.WrittenForm = v_strWrittenForm
            Sub_clsSubstitution.SpokenForm = v_strSpokenForm

            m_colSubstitutions.Add(Sub_clsSubstitution)

            m_clsMXLogging.UpdateActivityLog(920073, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920074, "Error Adding Substitution " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920463, "Exit", 3, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the written form, spoken form, description and type of the first entry whose ID
    ''' equals v_strID exactly; Category, ID and IsUser stay as they were. It returns True even when
    ''' no ID matched, so True does not show that an update happened.
    ''' </summary>
    Public Function ModifySubstitution(ByVal v_strID As String, ByVal v_strWrittenForm As String, ByVal v_strSpokenForm As String, ByVal v_strDescription As String, ByVal v_strType As String) As Boolean
        Try
            Dim intCount As Integer

            m_clsMXLogging.UpdateActivityLog(920075, "Enter", 3, 4)

            For intCount = 0 To m_colSubstitutions.Count - 1
                If m_colSubstitutions(intCount).ID = v_strID Then
                    m_colSubstitutions(intCount).WrittenForm = v_strWrittenForm
                    m_colSubstitutions(intCount).SpokenForm = v_strSpokenForm
                    m_colSubstitutions(intCount).Description = v_strDescription
                    m_colSubstitutions(intCount).Type = v_strType
                    Exit For
                End If
            Next

            m_clsMXLogging.UpdateActivityLog(920076, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920077, "Error Modifying Substitution " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920464, "Exit", 3, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the first entry whose ID matches exactly and returns True whether or not one was
    ''' found.
    ''' </summary>
    Public Function DeleteSubstitution(ByVal v_strID As String) As Boolean
        Try
            Dim intCount As Integer

            m_clsMXLogging.UpdateActivityLog(920078, "Enter", 3, 4)
            For intCount = 0 To m_colSubstitutions.Count - 1
                If m_colSubstitutions(intCount).ID = v_strID Then
                    ' Remove receives the very object at this index, so that entry is the one
                    ' taken out. Exit For must follow at once: the loop's upper bound was fixed at
                    ' the start, so continuing over the shortened list would index past its end
                    ' and throw.
                    m_colSubstitutions.Remove(m_colSubstitutions(intCount))
                    Exit For
                End If
            Next

            m_clsMXLogging.UpdateActivityLog(920079, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920080, "Error Deleting Substitution " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920465, "Exit", 3, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any reference obtained earlier from GetSubstitutions also becomes empty, because it is the
    ''' same list object.
    ''' </summary>
    Public Function ClearSubstitutions() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920084, "Enter", 3, 4)
            m_colSubstitutions.Clear()
            m_clsMXLogging.UpdateActivityLog(920085, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920086, "Error Clearing Substitutions " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920467, "Exit", 3, 4)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the internal list itself, not a copy, so a caller that adds or removes items changes
    ''' this class's state directly and bypasses the logging above.
    ''' </summary>
    Public Function GetSubstitutions() As List(Of clsSubstitution)
        Return m_colSubstitutions
    End Function
    ''' <summary>
    ''' One substitution entry, a plain holder with no validation. ID, description and both forms
    ''' start as empty strings, Category and Type stay Nothing until set, and IsUser starts False;
    ''' neither the load method nor the add method sets IsUser.
    ''' </summary>
    Public Class clsSubstitution
        Private m_strCategory As String
        Private m_strType As String
        Private m_strID As String = ""
        Private m_strDescription As String = ""
        Private m_strWrittenForm As String = ""
        Private m_strSpokenForm As String = ""
        Private m_blnIsUser As Boolean

        Public Property Category() As String
            Get
                Return m_strCategory
            End Get
            Set(ByVal value As String)
                m_strCategory = value
            End Set
        End Property
        Public Property Type() As String
            Get
                Return m_strType
            End Get
            Set(ByVal value As String)
                m_strType = value
            End Set
        End Property
        Public Property ID() As String
            Get
                Return m_strID
            End Get
            Set(ByVal value As String)
                m_strID = value
            End Set
        End Property
        Public Property Description() As String
            Get
                Return m_strDescription
            End Get
            Set(ByVal value As String)
                m_strDescription = value
            End Set
        End Property
        Public Property WrittenForm() As String
            Get
                Return m_strWrittenForm
            End Get
            Set(ByVal value As String)
                m_strWrittenForm = value
            End Set
        End Property
        Public Property SpokenForm() As String
            Get
                Return m_strSpokenForm
            End Get
            Set(ByVal value As String)
                m_strSpokenForm = value
            End Set
        End Property
        Public Property IsUser() As Boolean
            Get
                Return m_blnIsUser
            End Get
            Set(ByVal value As Boolean)
                m_blnIsUser = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Category strings for clsSubstitution.Category. AddSubstitution always uses USER, while
    ''' LoadSubstitution stores whatever string it is given.
    ''' </summary>
    Public Structure SubstitutionCategory
        Public Const USER = "User"
        Public Const ORGANIZATION = "Organization"
    End Structure
    ''' <summary>
    ''' Type strings for clsSubstitution.Type. The methods above store whatever type string is
    ''' passed and never compare it with these.
    ''' </summary>
    Public Structure SubstitutionType
        Public Const SUBSTITUTION = "substitution"
        Public Const SUBSTITUTION_REGEX = "substitution_regex"
        Public Const SUBSTITUTION_SCRIPT = "substitution_script"
    End Structure

End Class
