' Implements part of the kernel class: asynchronous load actions that remove an action provider
' and read or write persistent string data keyed by descriptor Id, plus a snapshot of the
' catalogue nodes. Each Begin method packs its arguments with a new AsyncResult and passes a
' private Action worker to AsyncResultFactory.StartAction. The worker does the work, raises the
' matching event, then completes the AsyncResult, which the End method reads back. The file also
' keeps the visibility of catalogue nodes in a text file of "key;flag" lines and reapplies it. A
' module loads an object from an assembly whose path and type name come from the registry.
Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWID.Exceptions
Imports PWUtil5
Imports PWUtil5.Resources
Imports System.Collections.ObjectModel
Imports PWID.Intern.Interfaces
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Reflection
Imports PWBO.UpdateManager

Partial Public Class clsPWBO
    Inherits clsPWBase
    Implements IPACTwareKernel
    Implements IPACTwareKernelInt
    Implements IPACTwareErrorHandler
    Implements IPACTwareLog
    Implements IPACTwareControlInformation
    Implements IPACTwareLoadAction
    Implements IPACTwareAction2
    Implements IPACTwareDiagnosis2
    Implements IPACTwareCatalogue

#Region "Declarations"

    ''' <summary>
    ''' Persistent data per descriptor Id. The workers lock on this dictionary instance itself, so
    ''' replacing it while calls are in progress would make them lock different objects. SyncLock on
    ''' Nothing throws, and the inner Catch turns that into an error result.
    ''' </summary>
    Private m_PersDataCol As Dictionary(Of String, String)

    ''' <summary>
    ''' Catalogue nodes. CatalogueCollection accepts Nothing here and locks on the list only while
    ''' copying it.
    ''' </summary>
    Private m_CatalogueCol As List(Of IPACTwareCatalogueNode)

    Private m_LoadActionCol As List(Of IPACTwareAsyncActionProvider)

#End Region

#Region "Kernel"

#Region "IPACTwareLoadAction"
    ''' <summary>
    ''' Remove action provider
    ''' </summary>
    ''' <param name="state">Action parameter</param>
    Private Sub ActionRemoveActionProvider(ByVal state As Object)
        ' The outer Try handles failures outside the inner Try, such as an exception from an event
        ' handler, by showing the exception.
        Try
            PWDebug.TraceIn()
            Dim blnResult As Boolean = False
            ' The state is the ActionParameterResult1 built in BeginRemoveActionProvider, so the
            ' generic types here must match the ones used there.
            Dim param As ActionParameterResult1(Of IPACTwareAsyncActionProvider) = state
            Dim asyncResult As AsyncResult(Of Boolean) = param.AsyncResult
            Dim err As Exception = Nothing
            Try
                ' The Contains check makes removing an absent provider a False result instead of
                ' an error. A provider listed twice loses only its first entry, because
                ' List.Remove removes only the first match.
                If Me.m_LoadActionCol.Contains(param.Result1) Then
                    Me.m_LoadActionCol.Remove(param.Result1)
                    blnResult = True
                End If
            Catch ex As Exception
                err = ex
            End Try
            ' The event is raised before the AsyncResult is completed. Handlers therefore see the
            ' outcome and any exception before the completion callback runs.
            RaiseEvent RemoveActionProviderEvent(Me, New PACTwareEventActionBaseArgs(param.InvokeId, blnResult, err))
            If Not err Is Nothing Then
                asyncResult.SetAsCompleted(err, False)
            Else
                asyncResult.SetAsCompleted(blnResult, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginRemoveActionProvider(ByVal invokeid As String, ByVal provider As PWID.Interfaces.IPACTwareAsyncActionProvider, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements PWID.Interfaces.IPACTwareLoadAction.BeginRemoveActionProvider
        ' Wraps callback and state in a new AsyncResult(Of Boolean) together with invokeid and
        ' provider. The worker casts state back to exactly this shape.
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IPACTwareAsyncActionProvider)(New AsyncResult(Of Boolean)(callback, state), invokeid, provider), AddressOf ActionRemoveActionProvider)
    End Function

    Public Function EndRemoveActionProvider(ByVal asyncResult As System.IAsyncResult) As Boolean Implements PWID.Interfaces.IPACTwareLoadAction.EndRemoveActionProvider
        ' Returns the Boolean that the worker stored, or surfaces the stored exception through
        ' AsyncResultFactory.
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event RemoveActionProviderEvent As EventHandler(Of PWID.EventArgs.PACTwareEventActionBaseArgs) Implements PWID.Interfaces.IPACTwareLoadAction.RemoveActionProviderEvent

    Private Sub ActionGetPersistentData(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim param As ActionParameterResult1(Of IPACTwareDescriptor) = state
            Dim asyncResult As AsyncResult(Of String) = param.AsyncResult
            Dim err As Exception = Nothing
            Dim strResult As String = ""
            Try
                SyncLock m_PersDataCol
                    ' A missing Id yields "", which looks the same as a stored empty string. For
                    ' example, after SetPersistentData with "", a Get reports success False and
                    ' returns "".
                    If Not m_PersDataCol.TryGetValue(param.Result1.Id, strResult) Then
                        strResult = ""
                    End If
                End SyncLock
            Catch ex As Exception
                err = ex
            End Try

            ' Success in the event means only that a non-empty string was found, not that the
            ' lookup ran without error.
            RaiseEvent GetPersistentDataEvent(Me, New PACTwareEventActionPersistentDataArgs(param.InvokeId, Not strResult = "", err, strResult))
            If Not err Is Nothing Then
                asyncResult.SetAsCompleted(err, False)
            Else
                asyncResult.SetAsCompleted(strResult, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginGetPersistentData(
        ByVal invokeid As String, ByVal Descriptor As IPACTwareDescriptor,
        ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements PWID.Interfaces.IPACTwareLoadAction.BeginGetPersistentData
        ' The descriptor travels as Result1, and the worker uses only its Id.
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IPACTwareDescriptor)(New AsyncResult(Of String)(callback, state), invokeid, Descriptor), AddressOf ActionGetPersistentData)
    End Function

    Public Function EndGetPersistentData(ByVal asyncResult As System.IAsyncResult) As String Implements PWID.Interfaces.IPACTwareLoadAction.EndGetPersistentData
        Return AsyncResultFactory.EndActionString(asyncResult)
    End Function

    Public Event GetPersistentDataEvent As EventHandler(Of PWID.EventArgs.PACTwareEventActionPersistentDataArgs) Implements PWID.Interfaces.IPACTwareLoadAction.GetPersistentDataEvent

    Private Sub ActionSetPersistentData(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim blnResult As Boolean = False
            Dim param As ActionParameterResult2(Of IPACTwareDescriptor, String) = state
            Dim asyncResult As AsyncResult(Of Boolean) = param.AsyncResult
            Dim err As Exception = Nothing
            Try
                SyncLock m_PersDataCol
                    ' Removing and then adding replaces any earlier value, so each Id holds one
                    ' string. A Nothing Id makes the dictionary throw inside the lock, and this is
                    ' reported as an error result.
                    If m_PersDataCol.ContainsKey(param.Result1.Id) Then
                        m_PersDataCol.Remove(param.Result1.Id)
                    End If
                    m_PersDataCol.Add(param.Result1.Id, param.Result2)
                End SyncLock
                ' Reached only after Add succeeds, so True means the value is now stored.
                blnResult = True
            Catch ex As Exception
                err = ex
            End Try
            RaiseEvent SetPersistentDataEvent(Me, New PACTwareEventActionBaseArgs(param.InvokeId, blnResult, err))
            If Not err Is Nothing Then
                asyncResult.SetAsCompleted(err, False)
            Else
                asyncResult.SetAsCompleted(blnResult, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginSetPersistentData(
        ByVal invokeid As String, ByVal Descriptor As IPACTwareDescriptor, ByVal data As String,
        ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements PWID.Interfaces.IPACTwareLoadAction.BeginSetPersistentData
        ' The data string travels as Result2, next to the descriptor in Result1.
        Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of IPACTwareDescriptor, String)(New AsyncResult(Of Boolean)(callback, state), invokeid, Descriptor, data), AddressOf ActionSetPersistentData)
    End Function

    Public Function EndSetPersistentData(ByVal asyncResult As System.IAsyncResult) As Boolean Implements PWID.Interfaces.IPACTwareLoadAction.EndSetPersistentData
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event SetPersistentDataEvent As EventHandler(Of PWID.EventArgs.PACTwareEventActionBaseArgs) Implements PWID.Interfaces.IPACTwareLoadAction.SetPersistentDataEvent

#End Region

#Region "IPACTwareCatalogue"
    ''' <summary>
    ''' Returns a read-only copy taken under the list's lock, so callers can iterate while the list
    ''' changes. A Nothing field yields an empty collection.
    ''' </summary>
    Private ReadOnly Property CatalogueCollection() As System.Collections.ObjectModel.ReadOnlyCollection(Of IPACTwareCatalogueNode) Implements PWID.Interfaces.IPACTwareCatalogue.Collection
        Get
            Dim list As List(Of IPACTwareCatalogueNode) = Nothing
            If Not Me.m_CatalogueCol Is Nothing Then
                SyncLock Me.m_CatalogueCol
                    list = New List(Of IPACTwareCatalogueNode)(Me.m_CatalogueCol)
                End SyncLock
            Else
                list = New List(Of IPACTwareCatalogueNode)
            End If
            Return list.AsReadOnly
        End Get
    End Property

#End Region
#End Region

End Class
'''<summary>
''' Verwalten das Zustand von Catalogue in Datenbank
'''</summary>
Public Class clsCatalogueStateRestore
    Inherits clsBase
    ''' <summary>
    ''' The file name is appended to CommonAppSettingsPath by plain concatenation, with no separator
    ''' added.
    ''' </summary>
    Private Const CCAT_STATE_FILE As String = "PACTwareCatatalogueState.dat"

    ''' <summary>
    ''' Holds hidden nodes only, keyed by their hash key. Lines read from the file are kept only
    ''' when hidden, and UpdateStateListe adds entries only for hidden nodes.
    ''' </summary>
    Private m_CatalogueNotVisibleCol As New clsCollection

    Sub New()
        MyBase.New()
        ' Stored state is loaded at construction, so UpdateDeviceCatalogue can be used right away.
        LoadStateFile()
    End Sub

    ''' <summary>
    ''' Only drops the collection reference and always reports True.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_CatalogueNotVisibleCol = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Datenbankzustand lesen
    ''' </summary>
    Private Sub LoadStateFile()
        Try
            PWDebug.TraceIn()
            ' A missing file leaves the hidden set empty, which means every node keeps its current
            ' visibility.
            If File.Exists(PACTwareSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE) Then
                Dim reader As StreamReader = New StreamReader(PACTwareSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE)
                While Not reader.EndOfStream
                    Dim line As String = reader.ReadLine
                    Dim catstate As New clsCatalogueState(line)
                    ' Lines whose flag is not "0" are ignored, because only hidden nodes need
                    ' restoring.
                    If Not catstate.Visible Then
                        Me.m_CatalogueNotVisibleCol.Add(catstate, catstate.Hashkey)
                    End If
                End While
                reader.Close()
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hashcode für Catalogue Knoten
    ''' </summary>
    ''' <param name="nod">Catalogue Knoten</param>
    ''' <returns>Hashcode für Catalogue Knoten</returns>
    Private Function GetNodeHashCode(nod As IPACTwareCatalogueNode) As String
        ' The key joins root path, ProgId and Name with no separator. For example, "ab"+"c" and
        ' "a"+"bc" give the same key "abc".
        GetNodeHashCode = nod.DtmRootPath & nod.ProgId & nod.Name
    End Function

    ''' <summary>
    ''' Neue Zustandsliste berechnen, und speichern in DB
    ''' </summary>
    ''' <param name="catcol">Catalogue</param>
    Public Sub UpdateStateListe(catcol As List(Of IPACTwareCatalogueNode))
        Dim key As String

        ' Visible nodes drop out of the hidden set, and hidden ones are added, so the set follows
        ' the catalogue's current state.
        For Each node As IPACTwareCatalogueNode In catcol
            key = GetNodeHashCode(node)
            If node.Visible Then
                m_CatalogueNotVisibleCol.Remove(key)
            Else
                Me.m_CatalogueNotVisibleCol.Add(New clsCatalogueState(key, False), key)
            End If
        Next

        'fügen der neuen Geräte
        Dim sw As New StreamWriter(PACTwareSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE)
        ' clsCollection is indexed from 1 here. Every stored entry is hidden, so every entry is
        ' written, and the file is fully rewritten each time.
        For lc As Integer = 1 To m_CatalogueNotVisibleCol.Count
            Dim catstate As clsCatalogueState = m_CatalogueNotVisibleCol.Item(lc)
            If Not catstate.Visible Then
                sw.WriteLine(catstate.DatabaseString)
            End If
        Next
        sw.Close()
        ' Called after the writer is closed, so the file exists and is no longer held open.
        clsFile.AllowAllAccess(PACTwareSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE)

    End Sub

    ''' <summary>
    ''' Aktualisierung der Geraetekatalog mit vermerken in DB
    ''' </summary>
    ''' <param name="catcol">Catalogue</param>
    Public Sub UpdateDeviceCatalogue(catcol As List(Of IPACTwareCatalogueNode))
        Dim catstate As clsCatalogueState
        Try
            PWDebug.TraceIn()
            For Each node As IPACTwareCatalogueNode In catcol
                ' The Nothing check treats a node with no stored entry as needing no change.
                catstate = m_CatalogueNotVisibleCol.Item(GetNodeHashCode(node))
                If Not catstate Is Nothing Then
                    ' Only stored entries that differ from the node are applied. Since stored
                    ' entries are hidden, this hides nodes that now show as visible. The call uses
                    ' a fresh invoke id and no callback, and its End method is never called.
                    If node.Visible <> catstate.Visible Then
                        node.BeginSetVisible(clsGuid.GetGuid(False), catstate.Visible, Nothing, Nothing)
                    End If
                End If
            Next
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

    End Sub

End Class

''' <summary>
''' Catalogue Knoten Sichtbarkeit Informationen
''' </summary>
Public Class clsCatalogueState
    Private m_Hashkey As String = ""
    Private m_Visible As Boolean = True
    Sub New(ByVal line As String)
        ' The first ";"-separated field is the key. An empty key leaves Visible True, so such a
        ' line is never kept as hidden by LoadStateFile.
        m_Hashkey = clsStringUtil.NextString(line, ";")
        If m_Hashkey <> "" Then
            ' Only an exact "0" hides the node. "1", a missing field or any other value leaves it
            ' visible. For example, "abc;0" gives key "abc" and Visible False.
            If clsStringUtil.NextString(line, ";") = "0" Then
                m_Visible = False
            End If
        End If
    End Sub
    Sub New(ByVal hashkey As String, ByVal visible As Boolean)
        m_Hashkey = hashkey
        m_Visible = visible
    End Sub

    Public ReadOnly Property Hashkey As String
        Get
            Return Me.m_Hashkey
        End Get
    End Property
    Public ReadOnly Property Visible As Boolean
        Get
            Return Me.m_Visible
        End Get
    End Property

    Public ReadOnly Property DatabaseString As String
        Get
            ' Produces "key;1" or "key;0", the same format the line constructor parses, so the
            ' file reads back the same.
            Return Me.m_Hashkey + ";" + IIf(m_Visible, "1", "0")
        End Get
    End Property

End Class

Friend Module modAssembly

    ''' <summary>
    ''' Load Object and execute initialize
    ''' </summary>
    ''' <param name="registrypath">Registry path of the object</param>
    ''' <param name="objecttype">Object type</param>
    ''' <returns>Object of the assembly</returns>
    Public Function LoadObject(ByVal registrypath As String, ByVal objecttype As String) As Object

        Dim objResult As Object = Nothing
        ' PATH and OBJECT are read from the local machine key under the product path plus
        ' registrypath. Both default to "" when absent.
        Dim strAssemblyPath As String = CStr(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTwareSystemInformation.LocalMachineRegistryPath, registrypath, "PATH", ""))
        ' Expands the placeholder to the install path, so "$(PACTwarePath)" followed by a file
        ' name becomes a path inside the install directory.
        strAssemblyPath = Replace(strAssemblyPath, "$(PACTwarePath)", PACTwareSystemInformation.Path)
        Dim strObjectName As String = CStr(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTwareSystemInformation.LocalMachineRegistryPath, registrypath, "OBJECT", ""))
        ' An empty or missing path is reported as ERR_OBJ_NOT_FOUND, and the function returns
        ' Nothing.
        If strAssemblyPath = "" Or Not clsFile.FileExist(strAssemblyPath) Then
            ShowMessage(ERR_OBJ_NOT_FOUND, PWID.Enumerations.PACTwareEnumMessageTypes.Err, 0, registrypath + "|" + strAssemblyPath)
        Else
            Dim objAssembly As Assembly
            Try
                objAssembly = Assembly.LoadFrom(strAssemblyPath)
            Catch ex As Exception
                ShowMessage(ERR_OBJ_LOAD, PWID.Enumerations.PACTwareEnumMessageTypes.Err, 0, registrypath + "|" + strAssemblyPath + "|" + ex.Message)
                ' Exit Function returns Nothing, because the function's return value was never
                ' set.
                Exit Function
            End Try
            Dim objtyp As Type
            Dim objItf As Object = Nothing
            ' With no OBJECT name, the first type that implements an interface named objecttype
            ' and can be instantiated is used. Exceptions for a single type are swallowed, so that
            ' type is simply skipped.
            If strObjectName = "" Then
                'Welches Objekt ist in Registry nicht vermerkt ---> all durchsuchen
                For Each objtyp In objAssembly.GetTypes()
                    Try
                        If Not objtyp.GetInterface(objecttype) Is Nothing Then
                            objItf = objAssembly.CreateInstance(objtyp.FullName)
                        End If
                    Catch ex As Exception
                    End Try
                    If Not objItf Is Nothing Then
                        Exit For
                    End If
                Next
                If objItf Is Nothing Then
                    ShowMessage(ERR_OBJ_LOAD, PWID.Enumerations.PACTwareEnumMessageTypes.Err, 0, registrypath + "|" + strAssemblyPath + "|NO PWBO object available in DLL")
                End If
            Else
                Try
                    ' The full type name is the assembly's simple name plus "." plus OBJECT, so
                    ' the type must sit in a namespace equal to the assembly name. CreateInstance
                    ' returns Nothing when no such type exists.
                    objItf = objAssembly.CreateInstance(objAssembly.GetName.Name & "." & strObjectName)
                    If objItf Is Nothing Then
                        ShowMessage(ERR_OBJ_LOAD, PWID.Enumerations.PACTwareEnumMessageTypes.Err, 0, registrypath + "|" + strAssemblyPath + "|Object <" & objAssembly.GetName.Name & "." & strObjectName & "> not in DLL")
                    End If
                    ' A factory is replaced by the object it builds. This happens only on the
                    ' named-object branch; the scan branch returns its instance as is.
                    If TypeOf objItf Is IPACTwareFactory Then
                        objItf = CType(objItf, IPACTwareFactory).FactoryLoadObject
                    End If
                Catch ex As Exception
                    ShowMessage(ERR_OBJ_LOAD, PWID.Enumerations.PACTwareEnumMessageTypes.Err, 0, registrypath + "|" + strAssemblyPath + "|" + ex.Message)
                    Exit Function
                End Try
            End If
            ' Nothing here means loading failed, and the matching message has already been shown.
            objResult = objItf
        End If
        Return objResult
    End Function

End Module
