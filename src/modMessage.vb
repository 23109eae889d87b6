' Turns numeric message IDs into text and shows it in a message box. GetMessage first asks
' MainLanguage for an entry in the "Errors" section keyed by the ID, and falls back to built-in
' texts only when that lookup returns an empty string. ShowMessage builds on GetMessage: it adds a
' caption, supplies a default text for unknown IDs, passes the text through clsStringUtil with the
' caller's fstr, and hands the result to AsyncActionHelper. MainLanguage and PWPOUiKernel from
' modGlobalVariables must be set before either is called.
Imports System.Windows.Forms
Imports System.Drawing
Imports PWUtil5
Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations

Friend Module modMessage

#Region " Konstanten "
    ''' <summary>
    ''' Each ID doubles as the key string in the "Errors" language section, so changing a value also
    ''' changes which translated entry is found.
    ''' </summary>
    Public Const MSG_IGNORE_CLOSE_DTM_ERR As Short = 200
    Public Const MSG_ADD_NOTPOSSIBLE As Short = 201
    Public Const MSG_REMOVE_MODULE As Short = 202
    Public Const MSG_DELETE_NOT_POSSIBLE As Short = 203
    Public Const MSG_STOP_CONNECT As Short = 204
    Public Const MSG_NO_CONNECTION As Short = 205
    Public Const MSG_STOP_DOWNLOAD As Short = 206
    Public Const MSG_KILL_NODE As Short = 207
    Public Const ERR_NO_PWDO_FOUND As Short = 208
    Public Const MSG_CONFIRM_NO_SAVE As Short = 209
    Public Const ERR_OBJ_NOT_FOUND As Short = 210
    Public Const ERR_OBJ_LOAD As Short = 211
    Public Const MSG_INIT_DEVICECATALOG_NOTPOSSIBLE As Short = 212
    Public Const MSG_STOP_UPLOAD As Short = 214
    Public Const MSG_STOP_DISCONNECT As Short = 215
    Public Const MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE As Short = 216
    Public Const MSG_CLOSE_WINDOW_NOT_POSSIBLE As Short = 217
    Public Const MSG_STOP_DOWNLOAD_NOT_POSSIBLE As Short = 218
    Public Const MSG_STOP_UPLOAD_NOT_POSSIBLE As Short = 219
    Public Const MSG_DELETE_PLANTNODE_NOT_POSSIBLE As Short = 220
    Public Const MSG_DISCONNECT_NOT_POSSIBLE As Short = 221
    Public Const MSG_CLOSE_PROJECT_NOT_POSSIBLE As Short = 222
    Public Const MSG_DEVICECAT_CHANGED_START_SCAN As Short = 223
    Public Const MSG_DEVICECAT_SCAN_FAILED As Short = 224
    Public Const MSG_PROJECTCHANGE_NOTPOSSIBLE_DIAGNOSISACTIVE As Short = 225
    Public Const MSG_UPLOAD_PROJECTLIST_FAILED As Short = 226
    Public Const MSG_DOWNLOAD_PROJECTLIST_FAILED As Short = 227
    Public Const MSG_CONNECT_PROJECTLIST_FAILED As Short = 228
    Public Const MSG_DISCONNECT_PROJECTLIST_FAILED As Short = 229
    Public Const MSG_FINISH_LOAD_PROJECT As Short = 230
#End Region

#Region " Modulglobale Variable "
    Public NoWarningCol As New Collection
#End Region


    ''' <summary>
    ''' Walks IDs 1 through 2000 and, for each one GetMessage resolves to nonempty text, asks
    ''' MainLanguage for the same key with that text as the default; strLine is overwritten on each
    ''' pass.
    ''' </summary>
    Public Sub PrintLangFile()
        Dim strLine As String
        Dim strDesc As String

        ' 2000 is well below Short.MaxValue 32767, so the Short counter cannot overflow.
        For I As Short = 1 To 2000
            strDesc = GetMessage(I)
            If strDesc <> "" Then
                ' Str gives a leading space for non-negative numbers, e.g. Str(201) is " 201", and
                ' LTrim turns it into the key "201".
                strLine = MainLanguage.GetString("Errors", LTrim(Str(I)), strDesc)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the translated text when the language file has one; otherwise it returns the
    ''' built-in text, or an empty string for IDs with no Case. id is ByRef but is never changed
    ''' here.
    ''' </summary>
    Public Function GetMessage(ByRef id As Short) As String
        Dim strDesc As String

        ' The empty default makes a missing entry indistinguishable from an empty one, so either
        ' case falls through to the built-in texts.
        strDesc = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        If strDesc = "" Then
            ' An ID without a Case, such as 1 or 213, leaves strDesc empty; ShowMessage then
            ' substitutes its generic error text.
            Select Case id
                Case MSG_DEVICECAT_SCAN_FAILED
                    strDesc = "Der letzte Gerätekatalogscan wurde unerwartet abgebrochen. Der Gerätekatalog Scan wird unter Verwendung der Option ""Scan in eigenem Prozess ausführen"" neu gestartet."
                Case MSG_DEVICECAT_CHANGED_START_SCAN
                    strDesc = "Auf Ihrem System wurden neue Geräte-DTMs installiert oder entfernt. Wollen Sie den PACTware Gerätekatalog jetzt neu aufbauen?"
                Case MSG_CLOSE_WINDOW_NOT_POSSIBLE
                    strDesc = "It was not possible to close the window <%s>. Project can not be closed."
                Case MSG_DELETE_PLANTNODE_NOT_POSSIBLE
                    strDesc = "It was not possible to delete the plantview node <%s>."
                Case MSG_IGNORE_CLOSE_DTM_ERR
                    strDesc = "Der Gerätetreiber <%s> konnte nicht geschlossen werden! Wollen Sie trotzdem fortfahren?"
                Case MSG_ADD_NOTPOSSIBLE
                    strDesc = "Das Modul ""%s"" kann an dieser Stelle nicht eingefügt werden."
                Case MSG_PROJECTCHANGE_NOTPOSSIBLE_DIAGNOSISACTIVE
                    strDesc = "Während das Lesen des Gerätestatus aktiv ist, sind keine Änderungen der Topologie möglich. Bitte warten Sie bis dies für alle Geräte abgeschlossen ist oder beenden Sie das Lesen des Gerätestatus."
                Case MSG_REMOVE_MODULE
                    strDesc = "Wollen Sie das Modul ""%s"" wirklich entfernen?"
                Case MSG_DELETE_NOT_POSSIBLE
                    strDesc = "Das Gerät konnte nicht entfernt werden."
                Case MSG_STOP_CONNECT
                    strDesc = "Wollen Sie den Verbindungsaufbau wirklich unterbrechen?"
                Case MSG_STOP_DISCONNECT
                    strDesc = "Wollen Sie den Verbindungsabbau wirklich unterbrechen?"
                Case MSG_NO_CONNECTION
                    strDesc = "Es besteht keine Verbindung zu %s. Soll die Verbindung aufgebaut werden?"
                Case MSG_STOP_DOWNLOAD
                    strDesc = "Wollen Sie den Download abbrechen?"
                Case MSG_STOP_DOWNLOAD_NOT_POSSIBLE
                    strDesc = "Der Download konnte nicht abgebrochen werden. Wollen Sie den Download trotzdem stoppen ohne auf eine Meldung des DTMs zu warten?"
                Case MSG_STOP_UPLOAD
                    strDesc = "Wollen Sie den Upload abbrechen?"
                Case MSG_STOP_UPLOAD_NOT_POSSIBLE
                    strDesc = "Der Upload konnte nicht abgebrochen werden. Wollen Sie den Upload trotzdem stoppen ohne auf eine Meldung des DTMs zu warten?"
                Case MSG_KILL_NODE
                    strDesc = "The device dtm is not fully unloaded. The Cancel button will force an unload. Continue?"
                Case ERR_NO_PWDO_FOUND
                    strDesc = "PACTware konnte die Gerätetreiber Instanz nicht laden!"
                Case MSG_CONFIRM_NO_SAVE
                    strDesc = "Wollen Sie die geänderten Daten wirklich verwerfen?"
                Case ERR_OBJ_NOT_FOUND
                    ' Texts may hold several %s placeholders; this one has two and ERR_OBJ_LOAD
                    ' has three, yet ShowMessage passes a single fstr string.
                    strDesc = "PACTware konnte das %s Object <%s> nicht finden!"
                Case ERR_OBJ_LOAD
                    ' Visual Basic does not process backslash escapes, so each \n remains a
                    ' literal backslash followed by n in this string.
                    strDesc = "PACTware konnte das %s Object <%s> nicht laden!\n\nFehler: %s"
                Case MSG_INIT_DEVICECATALOG_NOTPOSSIBLE
                    strDesc = "Diese Funktion kann nur aufgerufen werden, wenn kein Projekt geöffnet ist."
                Case MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE
                    strDesc = "Der Gerätekatalog kann nicht aktualisiert werden, da der schreibende Zugriff auf die Katalogdatenbank nicht möglich ist."
                Case MSG_DISCONNECT_NOT_POSSIBLE
                    strDesc = "Die Verbindung zum Gerät konnte nicht geschlossen werden.\nFehler: %s\nWollen Sie das Schliessen der Verbindung erzwingen?"
                Case MSG_CLOSE_PROJECT_NOT_POSSIBLE
                    strDesc = "PACTware konnte das Projekt nicht schliessen.\n\nFehler: %s\n\nWollen Sie das Schliessen des Projekts erzwingen?"
                Case MSG_UPLOAD_PROJECTLIST_FAILED
                    strDesc = "Beim Laden der Gerätedaten sind ein oder mehrere Fehler aufgetreten:\n\n%s"
                Case MSG_DOWNLOAD_PROJECTLIST_FAILED
                    strDesc = "Beim Schreiben der Gerätedaten sind ein oder mehrere Fehler aufgetreten:\n\n%s"
                Case MSG_CONNECT_PROJECTLIST_FAILED
                    strDesc = "Beim Verbindungsaufbau sind ein oder mehrere Fehler aufgetreten:\n\n%s"
                Case MSG_DISCONNECT_PROJECTLIST_FAILED
                    strDesc = "Beim Verbindungsabbau sind ein oder mehrere Fehler aufgetreten:\n\n%s"
                Case MSG_FINISH_LOAD_PROJECT
                    strDesc = "Projekt-Initialisierung abschließen"
            End Select
        End If
        ' Assigning to the function name sets the return value; the function then ends normally.
        GetMessage = strDesc
    End Function

    ''' <summary>
    ''' The result is whatever AsyncActionHelper.ShowMessageBox returns for the chosen buttons; by
    ''' default only an OK button is requested.
    ''' </summary>
    Public Function ShowMessage(ByVal id As Short, Optional ByVal buttons As PACTwareEnumMessageTypes = PACTwareEnumMessageTypes.PACTwareMessageOK, Optional ByVal helpid As Long = 0, Optional ByVal fstr As String = "") As PACTwareEnumMessageReturn
        Dim caption As String
        Dim wTxt As String

        ' The caption comes from the "frmMessage" key in the "frmMessage" section, and "PACTware"
        ' is used when that entry is missing.
        caption = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")
        wTxt = GetMessage(id)
        ' For an unknown ID the number is appended with Str's leading space, e.g. id 213 gives
        ' "Programmfehler! Fehlernummer 213" when the default text is used.
        If wTxt = "" Then
            wTxt = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            wTxt = wTxt & Str(id)
        End If
        ' FillString receives the text with its placeholders and fstr, and FormatString runs on
        ' that result, so the texts are processed in this order.
        wTxt = clsStringUtil.FillString(wTxt, fstr)
        wTxt = clsStringUtil.FormatString(wTxt)
        ' Nothing is passed as the second argument, and PWPOUiKernel must already be assigned
        ' because it is handed on as the first.
        Return AsyncActionHelper.ShowMessageBox(PWPOUiKernel, Nothing, wTxt, caption, buttons)
    End Function

End Module
