' Keeps an in-memory catalogue of voice shortcuts and the folders that group them, and answers
' name, ID and folder queries against it. Shortcuts and folders sit in two separate lists, and
' folder membership is held on each shortcut as an array of folder IDs rather than on the folder.
' LoadShortcut must run before LoadFolder, because LoadFolder links only to shortcut IDs that are
' already in the list. UpdateITGInfo should run once everything is loaded, because the link scans
' resolve linked shortcuts only against shortcuts present at that moment. Most public methods log
' entry and exit, catch every exception and report failure as False, or as True for the name
' checks.
Option Explicit On
Option Strict Off

Public Class clsShortcutsAndFolders
  ''' <summary>
  ''' Logger supplied by the caller; every method except the getters, GetShortcutIDFromSpokenForm,
  ''' GetXMLComponent and UpdateITGInfo writes activity entries through it.
  ''' </summary>
  Private m_clsMXLogging As MXLOGGING.clsLogging
  ''' <summary>
  ''' Folders carry no list of their shortcuts; a folder's contents are found by scanning each
  ''' shortcut's FolderIn array for the folder's ID.
  ''' </summary>
  Private m_colFolders As New Generic.List(Of clsFolder)
  ''' <summary>
  ''' Shortcuts in insertion order; lookups by ID, spoken form or name are linear scans, and the
  ''' first match wins when values repeat.
  ''' </summary>
  Private m_colShortcuts As New Generic.List(Of clsShortcut)

  Public Sub New(ByRef r_clsMXLogging As MXLOGGING.clsLogging)
    m_clsMXLogging = r_clsMXLogging

  End Sub

  ''' <summary>
  ''' Returns the ID of the first shortcut whose spoken form matches exactly, case included, or an
  ''' empty string when nothing matches or the scan throws.
  ''' </summary>
  Public Function GetShortcutIDFromSpokenForm(ByVal v_strSpokenForm As String) As String
    Try

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If m_colShortcuts(i).SpokenForm = v_strSpokenForm Then
          GetShortcutIDFromSpokenForm = m_colShortcuts(i).ID
          ' Jumps past the empty-string assignment below so the found ID is kept as the return
          ' value.
          GoTo ExitLine
        End If
      Next
      GetShortcutIDFromSpokenForm = ""
    Catch ex As Exception
      GetShortcutIDFromSpokenForm = ""
    End Try
ExitLine:

  End Function

  ''' <summary>
  ''' Empties both lists so a fresh load can start; returns False only if clearing or logging
  ''' throws.
  ''' </summary>
  Public Function ClearShortcutsAndFolders() As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920277, "Enter", 3, 4)

      Me.m_colFolders.Clear()
      Me.m_colShortcuts.Clear()

      m_clsMXLogging.UpdateActivityLog(920278, "Exit", 3, 4)

      ClearShortcutsAndFolders = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920279, "Error Clearing Shortcuts And Folders " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920468, "Exit", 3, 4)

      ClearShortcutsAndFolders = False

    End Try
  End Function

  ''' <summary>
  ''' Compares folder names case-insensitively by upper-casing both sides, so "Notes" and "NOTES"
  ''' count as the same name.
  ''' </summary>
  Public Function CheckIfFolderNameExists(ByVal v_strName As String) As Boolean
    Try
      Dim booFound As Boolean = False

      m_clsMXLogging.UpdateActivityLog(920479, "Enter", 3, 4)

      Dim foundFolders As List(Of clsFolder) = m_colFolders.FindAll(Function(p As clsFolder) p.FolderName.ToUpper = v_strName.ToUpper)
      If foundFolders.Count > 0 Then
        Return True
      Else
        Return False
      End If

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920481, "Error Checking If Folder Name Exist " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920482, "Exit", 3, 4)

      ' An error reports the name as taken, so a caller that refuses duplicate names will also
      ' refuse when the check itself fails.
      Return True
    End Try
  End Function

  ''' <summary>
  ''' A name is taken if it matches any shortcut's spoken form or any of its alternate names,
  ''' compared in upper case, across user and organization shortcuts alike.
  ''' </summary>
  Public Function CheckIfShortcutNameExists(ByVal v_strName As String) As Boolean
    Try
      Dim booFound As Boolean = False

      m_clsMXLogging.UpdateActivityLog(920483, "Enter", 3, 4)

      Dim foundShortcuts As List(Of clsShortcut) = m_colShortcuts.FindAll(Function(p As clsShortcut) p.SpokenForm.ToUpper = v_strName.ToUpper)
      If foundShortcuts.Count > 0 Then
        Return True
      End If

      ' Check also shortcut alternates
      For Each clsShortcut As clsShortcut In m_colShortcuts
        For Each clsAlternate As clsCommunicationInterface.clsShortcutAlternate In clsShortcut.Alternates
          If clsAlternate.name.ToUpper = v_strName.ToUpper Then
            Return True
          End If
        Next
      Next

      Return False

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920485, "Error Checking If Shortcut Name Exist " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920486, "Exit", 3, 4)

      ' Errors count as "exists", including one thrown by the alternates loop when a shortcut's
      ' Alternates list is Nothing.
      Return True
    End Try
  End Function

  ''' <summary>
  ''' Same check as CheckIfShortcutNameExists, but only shortcuts flagged IsUser take part, so an
  ''' organization shortcut with the same name does not block a personal one.
  ''' </summary>
  Public Function CheckIfPersonalShortcutNameExists(ByVal v_strName As String) As Boolean
    Try
      Dim booFound As Boolean = False

      m_clsMXLogging.UpdateActivityLog(920483, "Enter", 3, 4)

      ' AndAlso evaluates the spoken-form comparison first, so the IsUser flag is only consulted
      ' once the name already matches.
      Dim foundShortcuts As List(Of clsShortcut) = m_colShortcuts.FindAll(Function(p As clsShortcut) p.SpokenForm.ToUpper = v_strName.ToUpper AndAlso p.IsUser)
      If foundShortcuts.Count > 0 Then
        Return True
      End If

      ' Check also shortcut alternates
      For Each clsShortcut As clsShortcut In m_colShortcuts
        If clsShortcut.IsUser = True Then
          For Each clsAlternate As clsCommunicationInterface.clsShortcutAlternate In clsShortcut.Alternates
            If clsAlternate.name.ToUpper = v_strName.ToUpper Then
              Return True
            End If
          Next
        End If
      Next

      Return False

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920485, "Error Checking If Shortcut Name Exist " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920486, "Exit", 3, 4)

      Return True
    End Try
  End Function


  ''' <summary>
  ''' Builds a new shortcut from editor values, derives its broad type, category, link-derived flags
  ''' and recording behaviour, places it in its folder and the favorites folder "0", then appends it
  ''' to the list. Returns False if any step throws; the shortcut is then not added, because the Add
  ''' call comes last.
  ''' </summary>
  Public Function AddShortcut(ByVal v_strID As String, ByVal v_strWrittenForm As String, ByVal v_strSpokenForm As String, ByVal v_shtType As Int16, ByVal v_strDescription As String, ByVal v_strFolderID As String, ByVal v_strApplicationParameters As String, ByVal v_blnUser As Boolean, ByVal v_strActive As String, ByVal v_strVisible As String, ByVal v_strVoiceEnabled As String, ByVal v_lstAlternates As Generic.List(Of clsCommunicationInterface.clsShortcutAlternate), v_strInternalNotes As String, v_strLinks As String, v_strOwnerID As String, v_strOwnerName As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920517, "Enter", 3, 4)


      Dim clsShortcut As New clsShortcut
      clsShortcut.ID = v_strID
      clsShortcut.WrittenForm = v_strWrittenForm
      clsShortcut.SpokenForm = v_strSpokenForm
      clsShortcut.Description = v_strDescription
      clsShortcut.ShortcutTypeShort = v_shtType
      ' Option Strict is Off, so the string is converted to Boolean at run time; "True" or "False"
      ' in any case convert, while other text throws and makes AddShortcut return False.
      clsShortcut.Active = v_strActive
      clsShortcut.IsVisible = v_strVisible
      ' Goes through the Boolean VoiceEnabled property, which also rewrites the IsVoiceEnabled
      ' string as "True" or "False".
      clsShortcut.VoiceEnabled = v_strVoiceEnabled
      clsShortcut.InternalNotes = v_strInternalNotes
      clsShortcut.OwnerID = v_strOwnerID
      clsShortcut.OwnerName = v_strOwnerName

      clsShortcut.Alternates = v_lstAlternates
      clsShortcut.Links = v_strLinks

      ' Collapses the detailed numeric action code into one of the seven type strings; for example
      ' 5 (press key) becomes "Keyboard" and 13 (vision click) becomes "Workflow". Codes with no
      ' case here, such as 14 or -1, leave ShortcutType at its empty default.
      Select Case v_shtType
        Case ShortcutTypeShort.HTML_AUTOMATION
          clsShortcut.ShortcutType = ShortcutType.HTML_AUTOMATION
        Case ShortcutTypeShort.INSERT_TEMPLATE
          clsShortcut.ShortcutType = ShortcutType.INSERT_TEMPLATE
        Case ShortcutTypeShort.INSERT_TEXT
          clsShortcut.ShortcutType = ShortcutType.INSERT_TEXT
        Case ShortcutTypeShort.KEYBOARD_AUTOMATION, ShortcutTypeShort.KEYBOARD_AUTOMATION_PRESS_KEY, ShortcutTypeShort.KEYBOARD_AUTOMATION_DELAY
          clsShortcut.ShortcutType = ShortcutType.KEYBOARD_AUTOMATION
        Case ShortcutTypeShort.OPEN_FILE_OR_APPLICATION
          clsShortcut.ShortcutType = ShortcutType.OPEN_FILE_OR_APPLICATION
        Case ShortcutTypeShort.OPEN_WEB_PAGE
          clsShortcut.ShortcutType = ShortcutType.OPEN_WEB_PAGE
        Case ShortcutTypeShort.WORKFLOW_AUTOMATION, ShortcutTypeShort.WORKFLOW_AUTOMATION_ACTIVATE_WINDOW, ShortcutTypeShort.WORKFLOW_AUTOMATION_AUTOIT_SCRIPT, ShortcutTypeShort.WORKFLOW_VISION_CLICK, ShortcutTypeShort.WORKFLOW_AUTOMATION_VB_SCRIPT, ShortcutTypeShort.WORKFLOW_AUTOMATION_CLICK_MOUSE, ShortcutTypeShort.WORKFLOW_AUTOMATION_INSERT_TEXT_GRAMMAR, ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK, ShortcutTypeShort.WORKFLOW_AUTOMATION_PLAY_SOUND, ShortcutTypeShort.WORKFLOW_AUTOMATION_EVENTS_AUTOMATION, ShortcutTypeShort.WORKFLOW_AUTOMATION_GENERATIVE_AI
          clsShortcut.ShortcutType = ShortcutType.WORKFLOW_AUTOMATION
      End Select

      clsShortcut.ApplicationParameters = v_strApplicationParameters
      ' The category is set to lower-case "user" and then switched to "organization" for non-user
      ' shortcuts; IsUser is taken straight from the flag rather than parsed from the category.
      clsShortcut.Category = "user"
      clsShortcut.IsFavorite = "False"
      clsShortcut.ParentID = "0"
      clsShortcut.IsUser = v_blnUser
      If v_blnUser = False Then
        clsShortcut.Category = "organization"
      End If

      ' Set if shortcut contains text insert workflow
      SetContainsInsertTextGrammar(clsShortcut)
      ' Both link scans search the list before this shortcut is appended, so links to shortcuts
      ' added later are resolved only when UpdateITGInfo runs.
      SetContainsAIAssist(clsShortcut)

      ' The skip flag ends up True only when the written form has no insert-text-grammar (17),
      ' template (1) or insert-text (2) action, the type is not "Insert" and the type is not
      ' "Template". For example, a "Workflow" shortcut whose only action is "<ActionType>9<"
      ' skips, while any "Insert" shortcut does not.
      If Not (clsShortcut.WrittenForm.Contains("<ActionType>17") = False AndAlso clsShortcut.WrittenForm.Contains("<ActionType>1<") = False AndAlso clsShortcut.WrittenForm.Contains("<ActionType>2<") = False AndAlso clsShortcut.ShortcutType <> ShortcutType.INSERT_TEXT) OrElse clsShortcut.ShortcutType = ShortcutType.INSERT_TEMPLATE Then
        clsShortcut.SkipContextUpdateWhileRecording = False
      Else
        clsShortcut.SkipContextUpdateWhileRecording = True
      End If

      ' AddFolderIn ignores an ID already present, so a folder ID of "0" leaves a single entry.
      clsShortcut.AddFolderIn(v_strFolderID)
      clsShortcut.AddFolderIn("0")

      m_colShortcuts.Add(clsShortcut)

      m_clsMXLogging.UpdateActivityLog(920518, "Exit", 3, 4)

      AddShortcut = True


    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920519, "Error Adding Shortcut " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920520, "Exit", 3, 4)

      AddShortcut = False

    End Try
  End Function

  ''' <summary>
  ''' Sets ContainsInsertTextGrammar, WrittenFormITG and SkipITGTextInsert, either from the
  ''' shortcut's own text-grammar action (code 17) or from the first shortcut it links to (code 15)
  ''' that contains one. Errors are logged and leave whatever values were set before the failure.
  ''' </summary>
  Private Sub SetContainsInsertTextGrammar(ByVal v_clsShortcut As clsShortcut)
    Try
      Dim strITGWrittenform As String = ""

      ' Initialize values
      v_clsShortcut.ContainsInsertTextGrammar = False
      ' The flags are reset first so a modified shortcut that no longer has a text-grammar action
      ' or link loses stale values.
      v_clsShortcut.WrittenFormITG = ""
      v_clsShortcut.SkipITGTextInsert = False

      ' By default assume shortcut does not have insert text grammar
      If v_clsShortcut.WrittenForm.Contains("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_INSERT_TEXT_GRAMMAR.ToString) Then
        ' Action is an insert text grammar

        ' Set if shortcut contains an Insert Text Grammar
        v_clsShortcut.ContainsInsertTextGrammar = True
        ' For a direct text-grammar action the shortcut's own written form is the text-grammar
        ' source; for a link it is the target's written form.
        v_clsShortcut.WrittenFormITG = v_clsShortcut.WrittenForm

        If v_clsShortcut.WrittenForm.Contains("<SkipInsertion>true") Then
          v_clsShortcut.SkipITGTextInsert = True
        End If
      ElseIf v_clsShortcut.WrittenForm.Contains("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK.ToString) Then
        ' Is workflow automation action type link

        Dim intCurrentStartIndex As Integer
        Dim strLinkedShortcutName As String
        Dim intShortcutIndex As Integer

        ' IndexOf returns -1 when there are no more link actions, which ends the loop below.
        intCurrentStartIndex = v_clsShortcut.WrittenForm.IndexOf("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK.ToString)
        ' Each pass handles one link action; the loop stops at the first linked target that has a
        ' text-grammar action.
        Do While intCurrentStartIndex > 0
          ' Reads the ShortcutName value that follows this link action, which is the spoken form
          ' of the linked shortcut.
          strLinkedShortcutName = GetXMLComponent(v_clsShortcut.WrittenForm, "<ShortcutName>", intCurrentStartIndex)

          For intShortcutIndex = 0 To m_colShortcuts.Count - 1
            ' Targets are matched by spoken form, case-insensitively, so a rename of the target
            ' breaks the link.
            If m_colShortcuts(intShortcutIndex).SpokenForm.ToLower = strLinkedShortcutName.ToLower Then
              If m_colShortcuts(intShortcutIndex).WrittenForm.Contains("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_INSERT_TEXT_GRAMMAR.ToString) Then
                ' Target shortcut contains insert text grammar action.

                ' Set if shortcut contains an Insert Text Grammar
                v_clsShortcut.ContainsInsertTextGrammar = True
                v_clsShortcut.WrittenFormITG = m_colShortcuts(intShortcutIndex).WrittenForm

                If m_colShortcuts(intShortcutIndex).WrittenForm.Contains("<SkipInsertion>true") Then
                  v_clsShortcut.SkipITGTextInsert = True
                End If

                ' The first qualifying target wins; later link actions in the same written form
                ' are not examined.
                Exit Sub
              End If
            End If
          Next

          ' Starting 5 characters past the current match lands inside the "<ActionType>" tag just
          ' found, so the next IndexOf finds the following link action rather than the same one.
          intCurrentStartIndex = v_clsShortcut.WrittenForm.IndexOf("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK.ToString, intCurrentStartIndex + 5)
        Loop
      End If
    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(922245, "Error Setting ITG for Shortcut", 1, ex, 4)
    End Try
  End Sub


  ''' <summary>
  ''' Same scan as SetContainsInsertTextGrammar, but looks for the generative-AI action (code 19),
  ''' directly or in the first linked shortcut that has one, and only sets ContainsAIAssist.
  ''' </summary>
  Private Sub SetContainsAIAssist(ByVal v_clsShortcut As clsShortcut)
    Try
      Dim strITGWrittenform As String = ""

      ' Initialize values
      v_clsShortcut.ContainsAIAssist = False

      ' By default assume shortcut does not have AI Assist
      If v_clsShortcut.WrittenForm.Contains("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_GENERATIVE_AI.ToString) Then
        ' Action is AI assist

        ' Set if shortcut contains an AI Assist
        v_clsShortcut.ContainsAIAssist = True
      ElseIf v_clsShortcut.WrittenForm.Contains("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK.ToString) Then
        ' Is workflow automation action type link
        Dim intCurrentStartIndex As Integer
        Dim strLinkedShortcutName As String
        Dim intShortcutIndex As Integer

        ' Link actions are walked in order, with the same +5 step as the text-grammar scan, until
        ' IndexOf returns -1.
        intCurrentStartIndex = v_clsShortcut.WrittenForm.IndexOf("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK.ToString)
        Do While intCurrentStartIndex > 0
          strLinkedShortcutName = GetXMLComponent(v_clsShortcut.WrittenForm, "<ShortcutName>", intCurrentStartIndex)

          For intShortcutIndex = 0 To m_colShortcuts.Count - 1
            If m_colShortcuts(intShortcutIndex).SpokenForm.ToLower = strLinkedShortcutName.ToLower Then
              If m_colShortcuts(intShortcutIndex).WrittenForm.Contains("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_GENERATIVE_AI.ToString) Then
                ' Target shortcut contains AI Assist action.

                v_clsShortcut.ContainsAIAssist = True

                Exit Sub
              End If
            End If
          Next

          intCurrentStartIndex = v_clsShortcut.WrittenForm.IndexOf("<ActionType>" & ShortcutTypeShort.WORKFLOW_AUTOMATION_SHORTCUT_LINK.ToString, intCurrentStartIndex + 5)
        Loop
      End If

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(922503, "Error Setting AI Assist for Shortcut", 1, ex, 4)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the text between the first occurrence of the component tag at or after the start index
  ''' and the next "&lt;/". For example, in
  ''' "&lt;ActionType&gt;15&lt;/ActionType&gt;&lt;ShortcutName&gt;Open Chart&lt;/ShortcutName&gt;"
  ''' from index 0, the tag is found at 27 and "&lt;/" at 51, so Substring(41, 10) gives "Open
  ''' Chart".
  ''' </summary>
  Private Function GetXMLComponent(ByVal v_strWrittenForm As String, ByVal v_strComponent As String, ByVal v_intStartIndex As Integer) As String
    Dim intStartIndex As Integer
    Dim intEndIndex As Integer
    GetXMLComponent = String.Empty

    If v_strWrittenForm.Contains(v_strComponent) Then
      ' The Contains test covers the whole string, so the tag must actually occur at or after the
      ' start index for this IndexOf to return a usable position.
      intStartIndex = v_strWrittenForm.IndexOf(v_strComponent, v_intStartIndex)
      intEndIndex = v_strWrittenForm.IndexOf("</", intStartIndex)
      ' The end marker is any "</", so the value must not itself contain "</".
      GetXMLComponent = v_strWrittenForm.Substring(intStartIndex + v_strComponent.Length, intEndIndex - intStartIndex - v_strComponent.Length)
    End If
  End Function

  ''' <summary>
  ''' Overwrites the editable fields of the first shortcut with the given ID and recomputes its
  ''' link-derived flags and recording behaviour. Returns True even when no shortcut has that ID,
  ''' and leaves folder membership, ownership, category and favorite state unchanged.
  ''' </summary>
  Public Function ModifyShortcut(ByVal v_strID As String, ByVal v_strWrittenForm As String, ByVal v_strSpokenForm As String, ByVal v_strDescription As String, ByVal v_strFolderID As String, ByVal v_strArguments As String, ByVal v_shtType As Int16, ByVal v_strType As String, v_strInternalNotes As String, ByVal v_blnIsVisible As Boolean, ByVal v_blnIsVoiceEnabled As Boolean, ByVal v_lstAlternates As Generic.List(Of clsCommunicationInterface.clsShortcutAlternate), v_strLinks As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920529, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts(i).WrittenForm = v_strWrittenForm
          m_colShortcuts(i).SpokenForm = v_strSpokenForm
          m_colShortcuts(i).Description = v_strDescription
          m_colShortcuts(i).ApplicationParameters = v_strArguments
          ' Unlike AddShortcut, the type string is taken as given rather than derived from the
          ' numeric code, so the caller must keep the two consistent.
          m_colShortcuts(i).ShortcutType = v_strType
          m_colShortcuts(i).ShortcutTypeShort = v_shtType
          m_colShortcuts(i).InternalNotes = v_strInternalNotes
          ' Visibility and voice-enabled are stored as the strings "True"/"False"; the Boolean
          ' VoiceEnabled field is not updated here.
          m_colShortcuts(i).IsVisible = v_blnIsVisible.ToString
          m_colShortcuts(i).IsVoiceEnabled = v_blnIsVoiceEnabled.ToString
          m_colShortcuts(i).Alternates = v_lstAlternates
          m_colShortcuts(i).Links = v_strLinks

          ' Set if shortcut contains text insert workflow
          SetContainsInsertTextGrammar(m_colShortcuts(i))
          ' Both scans now run with the shortcut already in the list, so they can also reach
          ' shortcuts added after it was first created.
          SetContainsAIAssist(m_colShortcuts(i))

          If Not (m_colShortcuts(i).WrittenForm.Contains("<ActionType>17") = False AndAlso m_colShortcuts(i).WrittenForm.Contains("<ActionType>1<") = False AndAlso m_colShortcuts(i).WrittenForm.Contains("<ActionType>2<") = False AndAlso m_colShortcuts(i).ShortcutType <> ShortcutType.INSERT_TEXT) OrElse m_colShortcuts(i).ShortcutType = ShortcutType.INSERT_TEMPLATE Then
            m_colShortcuts(i).SkipContextUpdateWhileRecording = False
          Else
            m_colShortcuts(i).SkipContextUpdateWhileRecording = True
          End If


          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920530, "Exit", 3, 4)

      ' Success means no exception was thrown, not that a shortcut was found.
      ModifyShortcut = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920531, "Error Modifying Shortcut " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920532, "Exit", 3, 4)

      ModifyShortcut = False

    End Try
  End Function

  ''' <summary>
  ''' Removes the first shortcut with the given ID; a missing ID still returns True. Folders are
  ''' unaffected because membership lives only on the shortcut.
  ''' </summary>
  Public Function DeleteShortcut(ByVal v_strID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920537, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts.Remove(m_colShortcuts(i))
          ' Leaving straight after Remove matters: the For bound was fixed at the old count, so
          ' continuing would index past the shortened list.
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920538, "Exit", 3, 4)

      DeleteShortcut = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920539, "Error Deleting Shortcut " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920540, "Exit", 3, 4)

      DeleteShortcut = False

    End Try
  End Function

  ''' <summary>
  ''' Adds a folder ID to the shortcut's membership while keeping its existing folders; repeating
  ''' the copy to the same folder changes nothing.
  ''' </summary>
  Public Function CopyShortcutToFolder(v_strID As String, ByVal v_strToFolderID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920545, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts(i).AddFolderIn(v_strToFolderID)
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920546, "Exit", 3, 4)

      Return True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920562, "Error Copying Shortcut To Folder " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920547, "Exit", 3, 4)

      Return False

    End Try
  End Function

  ''' <summary>
  ''' Adds the target folder before removing the source. When both IDs are equal, the add finds it
  ''' already present and the removal then drops it, so the shortcut leaves that folder.
  ''' </summary>
  Public Function MoveShortcutToFolder(v_strID As String, ByVal v_strFromFolderID As String, ByVal v_strToFolderID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920552, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts(i).AddFolderIn(v_strToFolderID)
          m_colShortcuts(i).RemoveFolderIn(v_strFromFolderID)
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920553, "Exit", 3, 4)

      Return True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920563, "Error Moving Shortcut From Folder To Folder " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920554, "Exit", 3, 4)

      Return False

    End Try
  End Function



  ''' <summary>
  ''' Removes one folder ID from a shortcut's membership without deleting the shortcut itself, which
  ''' stays in the list and in its other folders.
  ''' </summary>
  Public Function DeleteShortcutFromFolder(v_strID As String, ByVal v_strFolderID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920559, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts(i).RemoveFolderIn(v_strFolderID)
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920560, "Exit", 3, 4)

      Return True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920564, "Error Deleting Shortcut From Folder " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920561, "Exit", 3, 4)

      Return False

    End Try
  End Function

  ''' <summary>
  ''' Creates a user folder and appends it without checking for an existing ID or name; callers use
  ''' CheckIfFolderNameExists for that.
  ''' </summary>
  Public Function AddFolder(ByVal v_strID As String, ByVal v_strName As String, ByVal v_strDescription As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920487, "Enter", 3, 4)

      Dim clsBaseFolder As New clsFolder
      clsBaseFolder.ID = v_strID
      clsBaseFolder.FolderName = v_strName
      clsBaseFolder.Description = v_strDescription
      clsBaseFolder.Category = "User"
      clsBaseFolder.IsUser = True

      m_colFolders.Add(clsBaseFolder)


      m_clsMXLogging.UpdateActivityLog(920488, "Exit", 3, 4)

      AddFolder = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920489, "Error Adding Shortcut Folder " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920490, "Exit", 3, 4)

      AddFolder = False

    End Try
  End Function

  ''' <summary>
  ''' Renames and re-describes the first folder with the given ID; a missing ID still returns True.
  ''' </summary>
  Public Function ModifyFolder(ByVal v_strID As String, ByVal v_strName As String, ByVal v_strDescription As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920491, "Enter", 3, 4)

      For i As Integer = 0 To m_colFolders.Count - 1

        If (m_colFolders(i).ID = v_strID) Then
          m_colFolders(i).FolderName = v_strName
          m_colFolders(i).Description = v_strDescription
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920492, "Exit", 3, 4)

      ModifyFolder = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920493, "Error Modifying Shortcut Folder " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920494, "Exit", 3, 4)

      ModifyFolder = False

    End Try
  End Function

  ''' <summary>
  ''' Removes only the folder entry; shortcuts keep that folder's ID in their FolderIn arrays until
  ''' it is removed from each one.
  ''' </summary>
  Public Function DeleteFolder(ByVal v_strID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920495, "Enter", 3, 4)

      For i As Integer = 0 To m_colFolders.Count - 1

        If (m_colFolders(i).ID = v_strID) Then
          m_colFolders.Remove(m_colFolders(i))
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(920496, "Exit", 3, 4)

      DeleteFolder = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920497, "Error Deleting Shortcut Folder " & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(920498, "Exit", 3, 4)

      DeleteFolder = False

    End Try
  End Function

  ''' <summary>
  ''' Stores "true" in lower case, matching LoadShortcut, which lower-cases the loaded value;
  ''' AddShortcut starts new shortcuts at "False".
  ''' </summary>
  Public Function SetAsFavoriteShortcut(ByVal v_strID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(921362, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts(i).IsFavorite = "true"
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(921364, "Exit", 3, 4)

      SetAsFavoriteShortcut = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(921365, "Error setting shortcut ass Favorite" & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(921366, "Exit", 3, 4)

      SetAsFavoriteShortcut = False

    End Try
  End Function

  ''' <summary>
  ''' Stores lower-case "false" on the first shortcut with the given ID; a missing ID still returns
  ''' True.
  ''' </summary>
  Public Function RemoveAsFavoriteShortcut(ByVal v_strID As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(921367, "Enter", 3, 4)

      For i As Integer = 0 To m_colShortcuts.Count - 1

        If (m_colShortcuts(i).ID = v_strID) Then
          m_colShortcuts(i).IsFavorite = "false"
          Exit For
        End If
      Next

      m_clsMXLogging.UpdateActivityLog(921368, "Exit", 3, 4)

      RemoveAsFavoriteShortcut = True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(921369, "Error removing Shortcut as Favorite" & ex.Message.ToString, 1, ex, 4)
      m_clsMXLogging.UpdateActivityLog(921370, "Exit", 3, 4)

      RemoveAsFavoriteShortcut = False

    End Try
  End Function

  ''' <summary>
  ''' Adds a folder from stored data and links each listed shortcut ID to it. Shortcut IDs not yet
  ''' loaded are skipped, so shortcuts must be loaded first.
  ''' </summary>
  Public Function LoadFolder(ByVal v_strID As String, ByVal v_strName As String, ByVal v_strDescription As String, ByVal v_strCategory As String, v_strOwnerName As String, v_strOwnerId As String, v_strReadOnly As String, ByVal v_strOwnerType As String, v_lstShortcuts As List(Of String)) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920274, "Enter", 4, 4)


      Dim clsBaseFolder As New clsFolder
      clsBaseFolder.ID = v_strID
      clsBaseFolder.Category = v_strCategory
      clsBaseFolder.Description = v_strDescription
      clsBaseFolder.FolderName = v_strName
      ' The comparison is case-sensitive, so only the exact string "User" marks a user folder.
      If v_strCategory = "User" Then
        clsBaseFolder.IsUser = True
      Else
        clsBaseFolder.IsUser = False
      End If
      clsBaseFolder.OwnerId = v_strOwnerId
      clsBaseFolder.OwnerName = v_strOwnerName
      clsBaseFolder.OwnerType = v_strOwnerType
      ' With Option Strict Off the string converts to Boolean at run time; text other than
      ' "True"/"False" throws and the method returns False after the folder has already been
      ' added.
      clsBaseFolder.ReadOnly = v_strReadOnly

      m_colFolders.Add(clsBaseFolder)

      ' For each listed ID, the inner loop stops at the first shortcut with that ID, so only one
      ' shortcut per ID is linked.
      For Each strShortcutID As String In v_lstShortcuts
        For Each clsShortcut As clsShortcut In m_colShortcuts
          If clsShortcut.ID = strShortcutID Then
            clsShortcut.AddFolderIn(v_strID)
            Exit For
          End If
        Next
      Next

      m_clsMXLogging.UpdateActivityLog(920275, "Exit", 4, 4)

      Return True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920276, "Error Loading shortcut folder " & ex.Message.ToString, 1, ex, 4)

      Return False

    End Try
  End Function

  ''' <summary>
  ''' Returns the live list, not a copy, so changes made by the caller alter this catalogue.
  ''' </summary>
  Public Function GetShortcutFolders() As Generic.List(Of clsFolder)
    GetShortcutFolders = m_colFolders
  End Function

  ''' <summary>
  ''' Returns the live shortcut list; callers that add or remove items bypass the logging and
  ''' derived-flag setup done by AddShortcut.
  ''' </summary>
  Public Function GetShortcuts() As Generic.List(Of clsShortcut)
    GetShortcuts = m_colShortcuts
  End Function

  ''' <summary>
  ''' Never returns Nothing: with no match it returns a new shortcut whose ID is the empty string,
  ''' which callers can test for.
  ''' </summary>
  Public Function GetShortcutByID(ByVal v_strID As String) As clsShortcut
    Dim ShortcutsFound As List(Of clsShortcut) = m_colShortcuts.FindAll(Function(p As clsShortcut) p.ID = v_strID)
    If ShortcutsFound.Count > 0 Then
      Return ShortcutsFound(0)
    Else
      Return New clsShortcut
    End If
  End Function

  ''' <summary>
  ''' Adds a shortcut from stored data with its type and category taken as given. It does not run
  ''' the text-grammar or AI link scans, so UpdateITGInfo must follow a load to fill those flags.
  ''' </summary>
  Public Function LoadShortcut(ByVal v_strID As String, ByVal v_strCategory As String, ByVal v_strType As String, ByVal v_strDescription As String, ByVal v_strWrittenForm As String, ByVal v_strSpokenForm As String, ByVal v_strParentID As String, ByVal v_strApplicationParameters As String, ByVal v_strVisible As String, ByVal v_strFavorite As String, ByVal v_strVoiceEnabled As String, ByVal v_strReadOnly As String, v_strInternalNotes As String, v_strActive As String, v_strOwnerId As String, v_strOwnerName As String, v_strUriPath As String, ByVal v_clsAlternates As List(Of clsCommunicationInterface.clsShortcutAlternate), v_strLinks As String) As Boolean
    Try
      m_clsMXLogging.UpdateActivityLog(920280, "Enter: ID:=" + v_strID + ", Category:=" + v_strCategory + ", Type:=" + v_strType + ", SpokenForm:=" + v_strSpokenForm + ", Visible:=" + v_strVisible + ", Favorite:=" + v_strFavorite + ", VoiceEnabled:=" + v_strVoiceEnabled, 4, 4)

      Dim clsShortcut As New clsShortcut
      clsShortcut.ID = v_strID
      clsShortcut.Category = v_strCategory
      clsShortcut.ShortcutType = v_strType
      clsShortcut.Description = v_strDescription
      clsShortcut.WrittenForm = v_strWrittenForm
      clsShortcut.SpokenForm = v_strSpokenForm
      clsShortcut.ParentID = v_strParentID
      clsShortcut.ApplicationParameters = v_strApplicationParameters
      clsShortcut.IsVisible = v_strVisible
      ' Lower-casing keeps favorite values in the same "true"/"false" form that
      ' SetAsFavoriteShortcut and RemoveAsFavoriteShortcut write.
      clsShortcut.IsFavorite = v_strFavorite.ToLower
      clsShortcut.IsVoiceEnabled = v_strVoiceEnabled
      ' The string converts to Boolean at run time; non-Boolean text throws, and the shortcut is
      ' then not added.
      clsShortcut.readyOnly = v_strReadOnly
      ' A missing note is stored as empty text so later string use of InternalNotes does not meet
      ' Nothing.
      If v_strInternalNotes Is Nothing Then
        clsShortcut.InternalNotes = ""
      Else
        clsShortcut.InternalNotes = v_strInternalNotes
      End If

      clsShortcut.Active = v_strActive
      clsShortcut.OwnerID = v_strOwnerId
      clsShortcut.OwnerName = v_strOwnerName
      clsShortcut.UriPath = v_strUriPath

      clsShortcut.Alternates = v_clsAlternates
      clsShortcut.Links = v_strLinks

      ' Only the exact category "User" marks a personal shortcut; "user" or "Organization" both
      ' leave IsUser False.
      If v_strCategory = "User" Then
        clsShortcut.IsUser = True
      Else
        clsShortcut.IsUser = False
      End If

      If Not (clsShortcut.WrittenForm.Contains("<ActionType>17") = False AndAlso clsShortcut.WrittenForm.Contains("<ActionType>1<") = False AndAlso clsShortcut.WrittenForm.Contains("<ActionType>2<") = False AndAlso clsShortcut.ShortcutType <> ShortcutType.INSERT_TEXT) OrElse clsShortcut.ShortcutType = ShortcutType.INSERT_TEMPLATE Then
        clsShortcut.SkipContextUpdateWhileRecording = False
      Else
        clsShortcut.SkipContextUpdateWhileRecording = True
      End If

      clsShortcut.AddFolderIn("0")  'Add to favorites folder so shortcuts related to language features will be enabled during recording 
      m_colShortcuts.Add(clsShortcut)

      m_clsMXLogging.UpdateActivityLog(920281, "Exit", 5, 4)

      Return True

    Catch ex As Exception
      m_clsMXLogging.UpdateActivityLog(920282, "Error Loading shortcut " & ex.Message.ToString, 1, ex, 4)
      Return False

    End Try
  End Function

  ''' <summary>
  ''' Any shortcut that contains a shortcut link pointing to an ITG shortcut will be updated with ITG info
  ''' </summary>
  Public Sub UpdateITGInfo()
    ' Runs after all shortcuts are loaded so that every link can be resolved, whichever order the
    ' shortcuts were loaded in.
    For intShortcutIndex As Integer = 0 To m_colShortcuts.Count - 1
      ' Update info if shortcut contains links to an ITG shortcut
      SetContainsInsertTextGrammar(m_colShortcuts(intShortcutIndex))
      SetContainsAIAssist(m_colShortcuts(intShortcutIndex))
    Next
  End Sub


  ''' <summary>
  ''' One shortcut: its spoken and written forms, type, flags and the IDs of the folders it belongs
  ''' to. Several flags are plain strings, while Active, VoiceEnabled and readyOnly are Booleans
  ''' filled by run-time conversion.
  ''' </summary>
  Public Class clsShortcut
    ''' <summary>
    ''' Backs the Boolean Visible property, which is separate from the IsVisible string; setting one
    ''' does not change the other.
    ''' </summary>
    Private m_blnVisible As Boolean
    ''' <summary>
    ''' Nothing until the first AddFolderIn call, and set back to Nothing when RemoveFolderIn
    ''' removes the last entry.
    ''' </summary>
    Private m_strFolderInID() As String
    Private m_strVoiceEnabled As String = ""
    Private m_strFavorite As String = ""
    Private m_strVisible As String = ""
    Private m_strApplicationParameters As String = ""
    Private m_strParentID As String = ""
    Private m_strSpokenForm As String = ""
    Private m_strWrittenForm As String = ""
    Private m_strWrittenFormITG As String = ""
    Private m_blnContainsAIAssist As Boolean = False
    Private m_blnContainsInsertTextGrammar As Boolean = False
    Private m_blnSkipITGTextInsert As Boolean = False
    Private m_blnSkipContextUpdateWhileRecording As Boolean = False
    Private m_strDescription As String = ""
    Private m_strID As String = ""
    Private m_strCategory As String = ""
    Private m_strType As String = ""
    Private m_shtTypeShort As Int16 = 0
    Private m_blnIsUser As Boolean
    Private m_strInternalNotes As String
    Private m_blnActive As Boolean
    Private m_blnVoiceEnabled As Boolean
    Private m_strOwnerType As String
    Private m_strOwnerID As String
    Private m_strOwnerName As String
    Private m_strQuickTypeName As String
    ''' <summary>
    ''' Alternate spoken names; CheckIfShortcutNameExists and CheckIfPersonalShortcutNameExists test
    ''' them as well as SpokenForm.
    ''' </summary>
    Public Alternates As List(Of clsCommunicationInterface.clsShortcutAlternate)
    Public Links As String = ""
    Private m_blnReadOnly As Boolean
    Private m_strUriPath As String

    ''' <summary>
    ''' Extracts the text between the first QuickKeys opening and closing tags of the written form,
    ''' or "" when the tag is absent or the extraction throws.
    ''' </summary>
    Public ReadOnly Property QuickKeys As String
      Get
        QuickKeys = ""
        If m_strWrittenForm IsNot Nothing Then
          If Me.m_strWrittenForm.Contains("<QuickKeys>") Then
            Try
              Dim intStartIndex As Integer = Me.m_strWrittenForm.IndexOf("<QuickKeys>")
              Dim intEndIndex As Integer = Me.m_strWrittenForm.IndexOf("</QuickKeys>")
              ' Takes the text from the opening tag up to the closing tag and then strips the
              ' opening tag; for "<QuickKeys>ctrl+q</QuickKeys>" the indexes are 0 and 17, giving
              ' "ctrl+q". A missing closing tag gives a negative length, which throws and yields
              ' "".
              QuickKeys = Me.m_strWrittenForm.Substring(intStartIndex, intEndIndex - intStartIndex)
              QuickKeys = QuickKeys.Replace("<QuickKeys>", "")
            Catch ex As Exception
              QuickKeys = ""
            End Try
          End If
        Else
          Return ""
        End If
      End Get
    End Property

    Public Property Visible As Boolean
      Set(value As Boolean)
        m_blnVisible = value
      End Set
      Get
        Return m_blnVisible
      End Get
    End Property

    Public ReadOnly Property FolderIn As String()
      Get
        FolderIn = m_strFolderInID
      End Get
    End Property

    ''' <summary>
    ''' Appends a folder ID unless it is already present, returning False for a duplicate and True
    ''' when added.
    ''' </summary>
    Public Function AddFolderIn(ByVal v_strID As String) As Boolean
      If Not m_strFolderInID Is Nothing Then
        For i As Integer = 0 To m_strFolderInID.Count - 1
          If m_strFolderInID(i) = v_strID Then
            Return False
          End If
        Next
        ' ReDim takes an upper bound, so using the old count as the bound grows the array by one;
        ' for example, length 2 becomes length 3 and the new ID goes to index 2.
        ReDim Preserve m_strFolderInID(m_strFolderInID.Count)
        m_strFolderInID(m_strFolderInID.Count - 1) = v_strID
        Return True
      Else
        ReDim m_strFolderInID(0)
        m_strFolderInID(0) = v_strID
        Return True
      End If
    End Function

    ''' <summary>
    ''' Drops the first matching folder ID by marking it, then rebuilding the array without the
    ''' marked entry through AddFolderIn. For example, {"0","12","5"} minus "12" becomes {"0","5"}.
    ''' The array must exist first, so this relies on an earlier AddFolderIn.
    ''' </summary>
    Public Function RemoveFolderIn(ByVal v_strID As String) As Boolean
      Dim i As Integer
      For i = 0 To m_strFolderInID.Count - 1
        If m_strFolderInID(i) = v_strID Then
          ' The marker means a real folder ID equal to "REMOVE" would also be dropped during the
          ' rebuild.
          m_strFolderInID(i) = "REMOVE"
          Exit For
        End If
      Next i

      Dim strFolders(m_strFolderInID.Count - 1) As String

      Array.Copy(m_strFolderInID, strFolders, m_strFolderInID.Length)

      ' Clearing the field lets AddFolderIn start a fresh array; the rebuild also collapses any
      ' repeated IDs, because AddFolderIn skips duplicates.
      m_strFolderInID = Nothing

      For i = 0 To strFolders.Count - 1
        If strFolders(i) <> "REMOVE" Then
          AddFolderIn(strFolders(i))
        End If
      Next i

      Return True
    End Function

    ''' <summary>
    ''' String form of voice enablement, written directly by LoadShortcut and ModifyShortcut and
    ''' indirectly by the VoiceEnabled setter.
    ''' </summary>
    Public Property IsVoiceEnabled As String
      Get
        Return m_strVoiceEnabled
      End Get
      Set(value As String)
        m_strVoiceEnabled = value
      End Set
    End Property

    Public Property IsFavorite As String
      Get
        Return m_strFavorite
      End Get
      Set(value As String)
        m_strFavorite = value
      End Set
    End Property

    ''' <summary>
    ''' True when the written form contains an EnableDuringRecording tag set to true, matched
    ''' case-insensitively on the lowered text; a missing written form gives False.
    ''' </summary>
    Public ReadOnly Property EnableDuringRecording As Boolean
      Get

        If m_strWrittenForm IsNot Nothing Then
          If m_strWrittenForm.ToLower.Contains("<enableduringrecording>true") Then
            Return True
          Else
            Return False
          End If
        Else
          Return False
        End If
      End Get
    End Property

    ''' <summary>
    ''' Same test as EnableDuringRecording, using the EnableWhileListening tag.
    ''' </summary>
    Public ReadOnly Property EnableWhileListening As Boolean
      Get
        If m_strWrittenForm IsNot Nothing Then
          If m_strWrittenForm.ToLower.Contains("<enablewhilelistening>true") Then
            Return True
          Else
            Return False
          End If
        Else
          Return False
        End If
      End Get

    End Property


    Public Property IsVisible As String
      Get
        Return m_strVisible
      End Get
      Set(value As String)
        ' An empty value defaults visibility to "True", so shortcuts loaded without a visibility
        ' value stay visible.
        If value = "" Then
          m_strVisible = "True"
        Else
          m_strVisible = value
        End If
      End Set
    End Property

    Public Property ApplicationParameters As String
      Get
        Return m_strApplicationParameters
      End Get
      Set(value As String)
        m_strApplicationParameters = value
      End Set
    End Property

    Public Property ParentID As String
      Get
        Return m_strParentID
      End Get
      Set(value As String)
        m_strParentID = value
      End Set
    End Property

    Public Property SpokenForm As String
      Get
        Return m_strSpokenForm
      End Get
      Set(value As String)
        m_strSpokenForm = value
      End Set
    End Property

    Public Property WrittenForm As String
      Get
        Return m_strWrittenForm
      End Get
      Set(value As String)
        m_strWrittenForm = value
      End Set
    End Property

    Public Property WrittenFormITG As String
      Get
        Return m_strWrittenFormITG
      End Get
      Set(value As String)
        m_strWrittenFormITG = value
      End Set
    End Property

    Public Property ContainsAIAssist As Boolean
      Get
        Return m_blnContainsAIAssist
      End Get
      Set(value As Boolean)
        m_blnContainsAIAssist = value
      End Set
    End Property

    Public Property ContainsInsertTextGrammar As Boolean
      Get
        Return m_blnContainsInsertTextGrammar
      End Get
      Set(value As Boolean)
        m_blnContainsInsertTextGrammar = value
      End Set
    End Property

    Public Property SkipITGTextInsert As Boolean
      Get
        Return m_blnSkipITGTextInsert
      End Get
      Set(value As Boolean)
        m_blnSkipITGTextInsert = value
      End Set
    End Property

    Public Property SkipContextUpdateWhileRecording As Boolean
      Get
        Return m_blnSkipContextUpdateWhileRecording
      End Get
      Set(value As Boolean)
        m_blnSkipContextUpdateWhileRecording = value
      End Set
    End Property

    Public Property Description As String
      Get
        Return m_strDescription
      End Get
      Set(value As String)
        m_strDescription = value
      End Set
    End Property

    Public Property ID As String
      Get
        Return m_strID
      End Get
      Set(value As String)
        m_strID = value
      End Set
    End Property

    Public Property Category As String
      Get
        Return m_strCategory
      End Get
      Set(value As String)
        m_strCategory = value
      End Set
    End Property

    Public Property ShortcutType As String
      Get
        Return m_strType
      End Get
      Set(value As String)
        m_strType = value
      End Set
    End Property

    Public Property ShortcutTypeShort As Int16
      Get
        Return m_shtTypeShort
      End Get
      Set(value As Int16)
        m_shtTypeShort = value
      End Set
    End Property

    Public Property IsUser As Boolean
      Get
        Return m_blnIsUser
      End Get
      Set(value As Boolean)
        m_blnIsUser = value
      End Set
    End Property

    Public Property InternalNotes As String
      Get

        InternalNotes = m_strInternalNotes

      End Get
      Set(value As String)

        m_strInternalNotes = value

      End Set
    End Property

    Public Property Active As Boolean
      Get

        Active = m_blnActive

      End Get
      Set(value As Boolean)

        m_blnActive = value

      End Set
    End Property

    ''' <summary>
    ''' Setting the Boolean also writes the matching "True"/"False" string into the IsVoiceEnabled
    ''' field, keeping the two in step for callers that use this setter.
    ''' </summary>
    Public Property VoiceEnabled As Boolean
      Get

        VoiceEnabled = m_blnVoiceEnabled

      End Get
      Set(value As Boolean)

        If value = True Then
          m_strVoiceEnabled = "True"
        Else
          m_strVoiceEnabled = "False"
        End If

        m_blnVoiceEnabled = value

      End Set
    End Property

    Public Property OwnerType As String
      Get

        OwnerType = m_strOwnerType

      End Get
      Set(value As String)

        m_strOwnerType = value

      End Set
    End Property

    Public Property OwnerID As String
      Get

        OwnerID = m_strOwnerID

      End Get
      Set(value As String)

        m_strOwnerID = value

      End Set
    End Property

    Public Property OwnerName As String
      Get

        OwnerName = m_strOwnerName

      End Get
      Set(value As String)

        m_strOwnerName = value

      End Set
    End Property

    Public Property QuickTypeName As String
      Get

        QuickTypeName = m_strQuickTypeName

      End Get
      Set(value As String)

        m_strQuickTypeName = value

      End Set
    End Property

    ''' <summary>
    ''' Read-only state of a loaded shortcut, set only by LoadShortcut.
    ''' </summary>
    Public Property readyOnly As Boolean
      Get

        readyOnly = m_blnReadOnly

      End Get
      Set(value As Boolean)

        m_blnReadOnly = value

      End Set
    End Property

    Public Property UriPath As String
      Get

        UriPath = m_strUriPath

      End Get
      Set(value As String)

        m_strUriPath = value

      End Set
    End Property

  End Class

  ''' <summary>
  ''' A folder's identity, display data and ownership; which shortcuts it holds is recorded on the
  ''' shortcuts, not here.
  ''' </summary>
  Public Class clsFolder
    Private m_strID As String = ""
    Private m_strFolderName As String = ""
    Private m_strCategory As String = ""
    Private m_strDescription As String = ""
    Private m_blnIsUser As Boolean
    Private m_blnReadOnly As Boolean
    Private m_strOwnerName As String
    Private m_strOwnerId As String
    Private m_strOwnerType As String
    Public Property ID As String
      Get
        Return m_strID
      End Get
      Set(value As String)
        m_strID = value
      End Set
    End Property

    Public Property FolderName As String
      Get
        Return m_strFolderName
      End Get
      Set(value As String)
        m_strFolderName = value
      End Set
    End Property

    Public Property Category As String
      Get
        Return m_strCategory
      End Get
      Set(value As String)
        m_strCategory = value
      End Set
    End Property

    Public Property Description As String
      Get
        Return m_strDescription
      End Get
      Set(value As String)
        m_strDescription = value
      End Set
    End Property

    Public Property IsUser As Boolean
      Get
        Return m_blnIsUser
      End Get
      Set(value As Boolean)
        m_blnIsUser = value
      End Set
    End Property

    ''' <summary>
    ''' Filled by LoadFolder from a string through run-time conversion; AddFolder leaves it False.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
      Get
        Return m_blnReadOnly
      End Get
      Set(value As Boolean)
        m_blnReadOnly = value
      End Set
    End Property

    Public Property OwnerName As String
      Get
        Return m_strOwnerName
      End Get
      Set(value As String)
        m_strOwnerName = value
      End Set
    End Property

    Public Property OwnerId As String
      Get
        Return m_strOwnerId
      End Get
      Set(value As String)
        m_strOwnerId = value
      End Set
    End Property

    Public Property OwnerType As String
      Get
        Return m_strOwnerType
      End Get
      Set(value As String)
        m_strOwnerType = value
      End Set
    End Property


  End Class

  ''' <summary>
  ''' Numeric action and type codes; AddShortcut and the link scans search written forms for them as
  ''' "&lt;ActionType&gt;" followed by the number, for example "&lt;ActionType&gt;15" for a shortcut
  ''' link.
  ''' </summary>
  Public Structure ShortcutTypeShort
    Public Const ALL As Int16 = -1
    Public Const HTML_AUTOMATION As Int16 = 0
    Public Const INSERT_TEMPLATE As Int16 = 1
    Public Const INSERT_TEXT As Int16 = 2
    Public Const KEYBOARD_AUTOMATION As Int16 = 3
    Public Const KEYBOARD_AUTOMATION_DELAY As Int16 = 4
    Public Const KEYBOARD_AUTOMATION_PRESS_KEY As Int16 = 5
    Public Const OPEN_FILE_OR_APPLICATION As Int16 = 6
    Public Const OPEN_WEB_PAGE As Int16 = 7
    Public Const WORKFLOW_AUTOMATION As Int16 = 8
    Public Const WORKFLOW_AUTOMATION_ACTIVATE_WINDOW As Int16 = 9
    Public Const WORKFLOW_AUTOMATION_AUTOIT_SCRIPT As Int16 = 10
    Public Const WORKFLOW_AUTOMATION_CLICK_MOUSE As Int16 = 11
    Public Const WORKFLOW_AUTOMATION_VB_SCRIPT As Int16 = 12
    Public Const WORKFLOW_VISION_CLICK As Int16 = 13
    Public Const WORKFLOW_AUTOMATION_MULTI_STEP As Int16 = 14
    Public Const WORKFLOW_AUTOMATION_SHORTCUT_LINK As Int16 = 15
    Public Const WORKFLOW_AUTOMATION_PLAY_SOUND As Int16 = 16
    Public Const WORKFLOW_AUTOMATION_INSERT_TEXT_GRAMMAR As Int16 = 17
    Public Const WORKFLOW_AUTOMATION_EVENTS_AUTOMATION As Int16 = 18
    Public Const WORKFLOW_AUTOMATION_GENERATIVE_AI As Int16 = 19
  End Structure

  ''' <summary>
  ''' Broad type names stored in ShortcutType; AddShortcut maps several numeric codes onto each one.
  ''' </summary>
  Public Structure ShortcutType
    Public Const HTML_AUTOMATION As String = "HTML"
    Public Const INSERT_TEMPLATE As String = "Template"
    Public Const INSERT_TEXT As String = "Insert"
    Public Const KEYBOARD_AUTOMATION As String = "Keyboard"
    Public Const OPEN_FILE_OR_APPLICATION As String = "Open File"
    Public Const OPEN_WEB_PAGE As String = "Open Web"
    Public Const WORKFLOW_AUTOMATION As String = "Workflow"
  End Structure

  ''' <summary>
  ''' Category names; LoadShortcut and LoadFolder compare against the literal "User", which equals
  ''' USER.
  ''' </summary>
  Public Structure ShortcutAndFolderCategory
    Public Const USER As String = "User"
    Public Const ORGANIZATION As String = "Organization"
  End Structure
End Class
