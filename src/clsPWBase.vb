' Provides the collection classes, descriptors and event-argument holders that expose nodes,
' devices, errors and log entries through the IPACTware interfaces. The collections key each
' object by its IPACTwareDescriptor id, and Item accepts either that id or a 1-based position.
' clsCatalogueNodeCollection also saves its nodes to the catalogue file under
' CommonAppSettingsPath and reads them back. SaveCatalogue writes the XML layout that
' LoadCatalogue checks by version. LoadCatalogue then opens a progress window with itself as event
' sink, and ReadCatalogue runs from OnLoad while the parsed XML is still held. The remaining
' classes carry values fixed at construction, apart from the Allowed and Handled answers in the
' exchange event arguments.
Option Explicit On

Imports PWID
Imports PWUtil4
Imports System.Xml

#Region "PW Collection Classes"

''' <summary>
''' Holds async action providers keyed by their descriptor id. Add and Remove are Friend, so only
''' this assembly changes membership, while the interface exposes only Count and Item.
''' </summary>
Public Class clsAsyncActionProviderCollection
    Inherits clsPWBase
    Implements IPACTwareAsyncActionProviderCollection

    'Private Class
    'Private properties
    Private m_Col As New clsCollection

    'Private methods
    'Constructor
    'Destructor

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        ' Releases only the collection reference and reports success; Count and Item have no
        ' collection to read afterwards.
        Dim fOK As Boolean = False

        fOK = True
        If fOK Then m_Col = Nothing

        Return fOK
    End Function

    'Friend Sub
    Friend Function Add(ByVal node As IPACTwareAsyncActionProvider) As Boolean
        ' The provider is viewed as IPACTwareDescriptor to get the key; a provider that does not
        ' implement that interface makes this conversion throw InvalidCastException.
        Dim desc As IPACTwareDescriptor = node

        Return m_Col.Add(node, desc.id, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Removes by the same descriptor id that Add used as key, so the object passed only needs to
    ''' carry the same id, not be the same instance.
    ''' </summary>
    Friend Function Remove(ByVal node As IPACTwareAsyncActionProvider) As Boolean
        Dim desc As IPACTwareDescriptor = node

        Return m_Col.Remove(desc.id)
    End Function

    'Friend Function

    'Public Property

    'Public Sub

    'Public Function
    Public ReadOnly Property Count() As Integer Implements IPACTwareAsyncActionProviderCollection.Count
        Get
            Return m_Col.Count()
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing instead of failing when nothing matches. A String is matched by scanning
    ''' every entry's id, and the first match wins. Any other value is taken as a 1-based position:
    ''' with three entries, 2 returns the second entry, while 0 or 4 returns Nothing.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwareAsyncActionProvider Implements IPACTwareAsyncActionProviderCollection.Item
        Dim fnd As IPACTwareAsyncActionProvider = Nothing

        If TypeOf index Is String Then
            For I As Integer = 1 To m_Col.Count()
                If CType(m_Col.Item(I), IPACTwareDescriptor).id = index Then
                    fnd = CType(m_Col.Item(I), IPACTwareAsyncActionProvider)
                    Exit For
                End If
            Next
        ElseIf index > 0 And index <= m_Col.Count Then
            fnd = CType(m_Col.Item(index), IPACTwareAsyncActionProvider)
        End If

        Return fnd
    End Function

End Class

''' <summary>
''' Keeps catalogue nodes keyed by descriptor id and persists them to the catalogue file. It also
''' acts as the IPACTwareWindowEvents sink of the progress window that LoadCatalogue opens. The file
''' is read inside OnLoad while that window shows progress and can be cancelled.
''' </summary>
Public Class clsCatalogueNodeCollection
    Inherits clsPWBase
    Implements IPACTwareCatalogueNodeCollection

    Implements IPACTwareWindowEvents

    ''' <summary>
    ''' SaveCatalogue writes this value into the Version attribute, and LoadCatalogue compares it as
    ''' a string and refuses a file with any other value, so the file layout and this value have to
    ''' change together.
    ''' </summary>
    Private Const CCATALOGUE_VERSION As String = "6"
    Private Const CCAT_ROOT As String = "PACTwareCatalogue"
    Private Const CCAT_MAIN As String = "PACTware"
    Private Const CCAT_VERSION As String = "Version"
    Private Const CCAT_CREATORVERSION As String = "CreatorVersion"
    Private Const CCAT_CREATOR As String = "Creator"
    ''' <summary>
    ''' Names the attribute on each node element that holds the id of the device object able to
    ''' rebuild that node.
    ''' </summary>
    Private Const CXML_DEVICEOBJECTID As String = "DeviceObjectId"

    'Private Class
    'Private properties
    Private m_CatalogueNodeCol As New clsCollection
    ''' <summary>
    ''' Set by OnLoad and cleared by OnUnload. SetState treats Nothing here as a cancel, and
    ''' ReadCatalogue calls Unload through it when it finishes.
    ''' </summary>
    Private m_PWWindow As IPACTwareWindow

    ''' <summary>
    ''' Exists only during LoadCatalogue, which creates and loads it and sets it to Nothing at the
    ''' end; ReadCatalogue can read the file only within that call.
    ''' </summary>
    Private m_Xml As clsXml

    ''' <summary>
    ''' Count of child elements under Nodes, used by SetState as the divisor for progress
    ''' percentages.
    ''' </summary>
    Private m_MaxVal As Long
    ''' <summary>
    ''' Latched by SetState once the window reports a cancel or is gone, and reset at the start of
    ''' each ReadCatalogue.
    ''' </summary>
    Private m_Cancel As Boolean


    ''' <summary>
    ''' True from just before the progress window opens until ReadCatalogue ends or fails;
    ''' UnloadValid refuses to close the window while it is set.
    ''' </summary>
    Private m_LoadStarted As Boolean

    'Private methods
    'Constructor
    'Destructor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        ' Only the node collection is released; the window and XML references are left as they
        ' are.
        Dim fOK As Boolean = False

        fOK = True
        If fOK Then m_CatalogueNodeCol = Nothing

        Return fOK
    End Function

    'Friend Sub

    'Friend Function

    'Public Property

    Private WriteOnly Property Max() As Long
        Set(ByVal value As Long)
            m_MaxVal = value
        End Set
    End Property

    'Public Sub

    'Public Function

    Private Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean
        ' Once cancelled, returns False at once without asking the window again. Otherwise sends
        ' Value as a percentage of m_MaxVal, so position 3 of 12 nodes sends 25, and a False
        ' answer from OnProgress is taken as a cancel.
        If m_Cancel Then Return False
        If Not m_PWWindow Is Nothing Then
            m_Cancel = Not m_PWWindow.OnProgress(CSng(Value / m_MaxVal * 100), statestr)
        Else
            m_Cancel = True
        End If
        ' Pumps pending window messages so the progress window can repaint and deliver a cancel
        ' while the read loop keeps this thread busy.
        System.Windows.Forms.Application.DoEvents()
        Return Not m_Cancel
    End Function

    ''' <summary>
    ''' Rebuilds the node collection from m_Xml one node element at a time, then clears
    ''' m_LoadStarted and closes the progress window. OnLoad is its only caller here.
    ''' </summary>
    Private Sub ReadCatalogue()

        Dim dobj As IPACTwareDeviceInt
        Dim cataloguenode As IPACTwareCatalogueNode
        Dim nodeblob As String
        Dim doData As XmlElement
        Dim dobjcol As IPACTwareDeviceCollection

        Try
            TraceIn()
            m_Cancel = False


            'Ermitteln aller verfügbaren DO-Objekte
            dobjcol = PWBOInt.DeviceObjects()

            ' Earlier nodes are discarded before reading starts, so after a cancel or an error the
            ' collection holds only the nodes read up to that point.
            m_CatalogueNodeCol = New clsCollection

            Dim nodeselement As XmlElement
            Dim element As XmlElement
            Dim dobjid As String

            nodeselement = m_Xml.GetFirstElement(CCAT_ROOT & "/Nodes")
            Max = nodeselement.ChildNodes.Count()
            element = m_Xml.GetFirstChildElement(nodeselement)
            Dim pos As Long = 0
            While Not element Is Nothing
                pos += 1
                ' A cancel in the progress window ends the read.
                If Not SetState(pos, "") Then Exit While
                ' The value is looked up under CXML_DEVICEOBJECTID, which SaveCatalogue writes as
                ' an attribute of each node element.
                dobjid = m_Xml.GetInformationByElement(element, CXML_DEVICEOBJECTID)
                ' A lookup that throws, or a device that does not implement IPACTwareDeviceInt,
                ' leaves dobj as Nothing. That node is then skipped instead of ending the whole
                ' read.
                Try
                    dobj = CType(dobjcol.Item(dobjid), IPACTwareDeviceInt)
                Catch ex As Exception
                    dobj = Nothing
                End Try


                If Not dobj Is Nothing Then

                    ' Der deviceobjekt ist auf der local maschine vorhanden.

                    doData = m_Xml.GetFirstElement("NodeData", element)
                    ' This is the string that SaveCatalogue took from
                    ' IPACTwarePersistentData.GetData; the device object turns it back into a
                    ' node.
                    nodeblob = m_Xml.GetInformation("Data", doData)

                    cataloguenode = dobj.CreateCatalogueNodeFromBlob(nodeblob)
                    ' When the device cannot rebuild the blob it returns Nothing, and the node is
                    ' dropped without notice.
                    If Not cataloguenode Is Nothing Then
                        Add(cataloguenode)
                    End If

                End If
                element = m_Xml.GetNextElement(element)
            End While

            ' The flag must be cleared before Unload, because UnloadValid refuses the close while
            ' it is True.
            m_LoadStarted = False
            m_PWWindow.Unload()

            TraceOut()

        Catch ex As Exception
            ' On any failure the exception is shown and the same cleanup runs. The inner Try keeps
            ' a failing Unload, such as one on a window reference already set to Nothing, from
            ' escaping OnLoad.
            ShowException(ex)
            Try
                m_LoadStarted = False
                m_PWWindow.Unload()

            Catch ex1 As Exception
            End Try

        End Try
    End Sub

    ''' <summary>
    ''' Keyed by descriptor id, the same key that Remove uses.
    ''' </summary>
    Friend Sub Add(ByVal CatalogueNode As IPACTwareCatalogueNode)
        Dim desc As IPACTwareDescriptor = CatalogueNode
        m_CatalogueNodeCol.Add(CatalogueNode, desc.id, Nothing, Nothing)
    End Sub

    Friend Sub Remove(ByVal CatalogueNode As IPACTwareCatalogueNode)
        Dim desc As IPACTwareDescriptor = CatalogueNode
        m_CatalogueNodeCol.Remove(desc.id)
    End Sub

    ''' <summary>
    ''' Writes every node, in collection order, to the catalogue file in the layout that
    ''' LoadCatalogue and ReadCatalogue expect, then grants the built-in Users group full control
    ''' over that file. Exceptions are not caught here and reach the caller.
    ''' </summary>
    Friend Sub SaveCatalogue()

        Dim Doc As New Xml.XmlDocument
        Dim Data As String
        Dim CatalogueNode As IPACTwareCatalogueNode
        Dim RootElement As Xml.XmlElement
        Dim CatalogueElement As Xml.XmlElement
        Dim NodeDataElement As Xml.XmlElement
        Dim attribute As XmlAttribute
        Dim desc As IPACTwareDescriptor
        Dim datainterface As IPACTwarePersistentData
        Dim i As Long

        ' desc is reused: first for the application object's id and version, then for each node,
        ' then for that node's device object.
        desc = PWBO

        Dim XmWr As New Xml.XmlTextWriter(PACTware.CommonAppSettingsPath & CPACTWARE_CATALOGUE_FILE, Nothing)
        XmWr.Formatting = Formatting.Indented
        XmWr.Indentation = 2

        Dim sid As System.Security.Principal.SecurityIdentifier
        Dim ntaccount As System.Security.Principal.NTAccount

        RootElement = Doc.CreateElement(CCAT_ROOT)
        Doc.AppendChild(RootElement)

        CatalogueElement = Doc.CreateElement(CCAT_MAIN)
        attribute = Doc.CreateAttribute("Id")
        attribute.Value = desc.id
        CatalogueElement.Attributes.Append(attribute)
        attribute = Doc.CreateAttribute(CCAT_CREATORVERSION)
        attribute.Value = desc.version
        CatalogueElement.Attributes.Append(attribute)
        attribute = Doc.CreateAttribute(CCAT_VERSION)
        ' LoadCatalogue checks only this Version value; CreatorVersion records the writer's own
        ' version and is not read back.
        attribute.Value = CCATALOGUE_VERSION
        CatalogueElement.Attributes.Append(attribute)
        RootElement.AppendChild(CatalogueElement)

        CatalogueElement = Doc.CreateElement("Nodes")
        RootElement.AppendChild(CatalogueElement)
        ' From here on RootElement points at Nodes, so each node element is appended under the
        ' element that ReadCatalogue counts and walks.
        RootElement = CatalogueElement

        For i = 1 To m_CatalogueNodeCol.Count()
            CatalogueNode = CType(m_CatalogueNodeCol.Item(i), IPACTwareCatalogueNode)
            desc = CatalogueNode
            ' Str puts a leading space before positive numbers and Trim removes it, so i = 3
            ' yields Node3. ReadCatalogue walks the children in order and does not depend on these
            ' names.
            CatalogueElement = Doc.CreateElement("Node" & Trim(Str(i)))
            RootElement.AppendChild(CatalogueElement)
            attribute = Doc.CreateAttribute("Id")
            attribute.Value = desc.id
            CatalogueElement.Attributes.Append(attribute)
            attribute = Doc.CreateAttribute(CCAT_VERSION)
            attribute.Value = desc.version
            CatalogueElement.Attributes.Append(attribute)

            ' The device object's id is stored so that ReadCatalogue can find the device that
            ' rebuilds this node.
            desc = CatalogueNode.DeviceObject
            attribute = Doc.CreateAttribute(CXML_DEVICEOBJECTID)
            attribute.Value = desc.id
            CatalogueElement.Attributes.Append(attribute)

            ' Each node must also implement IPACTwarePersistentData; its GetData string becomes
            ' the Data attribute of a NodeData child element.
            datainterface = CatalogueNode
            Data = datainterface.GetData()
            NodeDataElement = Doc.CreateElement("NodeData")
            attribute = Doc.CreateAttribute("Data")
            attribute.Value = Data
            NodeDataElement.Attributes.Append(attribute)
            CatalogueElement.AppendChild(NodeDataElement)
        Next
        ' The document is saved and the writer closed before the access rule is changed, since
        ' GetAccessControl needs the finished file on disk.
        Doc.Save(XmWr)
        XmWr.Close()

        ' The well-known Users SID is translated to its local account name, so the rule names the
        ' right group whatever it is called on this system.
        sid = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinUsersSid, Nothing)
        ntaccount = DirectCast(sid.Translate(GetType(System.Security.Principal.NTAccount)), System.Security.Principal.NTAccount)

        Dim accessControl As System.Security.AccessControl.FileSecurity

        accessControl = System.IO.File.GetAccessControl(PACTware.CommonAppSettingsPath & CPACTWARE_CATALOGUE_FILE)
        ' Adds an Allow rule to the file's existing access list instead of replacing that list.
        accessControl.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(ntaccount, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
        System.IO.File.SetAccessControl(PACTware.CommonAppSettingsPath & CPACTWARE_CATALOGUE_FILE, accessControl)
    End Sub

    ''' <summary>
    ''' Returns False when the file cannot be loaded, when its version differs from
    ''' CCATALOGUE_VERSION, or when the progress window returns an empty string. In the first two
    ''' cases no window is shown and the collection is left unchanged.
    ''' </summary>
    Friend Function LoadCatalogue() As Boolean
        Dim retval As Boolean = True
        Dim content As String

        m_Xml = New clsXml
        Try
            m_Xml.Load(PACTware.CommonAppSettingsPath & CPACTWARE_CATALOGUE_FILE)
        Catch ex As Exception
            retval = False
        End Try
        If retval Then
            ' The path matches the element names and the Version attribute that SaveCatalogue
            ' writes.
            content = m_Xml.GetInformation(CCAT_ROOT & "/" & CCAT_MAIN & "/" & CCAT_VERSION)
            retval = (content = CCATALOGUE_VERSION)
        End If

        If retval Then
            'Das Fenster im Vordergrund anzeigen wird gestarted.
            ' Set before the window runs the load, so closing is blocked while it reads.
            m_LoadStarted = True
            ' Me is passed as the window's event sink. ReadCatalogue, reached through OnLoad,
            ' needs m_Xml, which stays set until this call returns.
            content = PWPOUiKernel.ShowProgressWindow(Me, "Lade Gerätekatalog")
            retval = (content <> "")
        End If
        ' The parsed file is released once the window returns, whatever the result.
        m_Xml = Nothing
        Return retval
    End Function

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return CCLASSID_PWCAT
        End Get
    End Property


    Public ReadOnly Property Count() As Integer Implements IPACTwareCatalogueNodeCollection.Count
        Get
            Return m_CatalogueNodeCol.Count()
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other collections here, the index goes straight to clsCollection.Item with no id
    ''' scan or range check, so clsCollection decides what happens on unknown keys and bad
    ''' positions.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwareCatalogueNode Implements IPACTwareCatalogueNodeCollection.Item
        Return CType(m_CatalogueNodeCol.Item(index), IPACTwareCatalogueNode)
    End Function

    ''' <summary>
    ''' The window is stored first, because ReadCatalogue reports progress and calls Unload through
    ''' it.
    ''' </summary>
    Public Sub OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        m_PWWindow = wnd
        ReadCatalogue()
    End Sub

    ''' <summary>
    ''' After this, SetState treats the missing window as a cancel.
    ''' </summary>
    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        m_PWWindow = Nothing
    End Sub

    ''' <summary>
    ''' Blocks closing while a load is marked as running, and allows it otherwise.
    ''' </summary>
    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        If m_LoadStarted Then Return False
        Return True
    End Function
End Class

''' <summary>
''' Holds device objects in a Visual Basic Collection keyed by descriptor id. Count and Item trace
''' their calls and turn any exception into a ShowException call with a default result.
''' </summary>
Public Class clsDOCollection
    Inherits clsPWBase
    Implements IPACTwareDeviceCollection

    Private m_Collection As New Collection


    Friend Sub Add(ByVal doobj As IPACTwareDevice)
        Dim desc As IPACTwareDescriptor = doobj
        ' Collection.Add compares keys without regard to case and raises ArgumentException for a
        ' key already present. That exception is not caught here, so a duplicate id reaches the
        ' caller.
        m_Collection.Add(doobj, desc.id)
    End Sub

    'Private class
    'Private properties

    'Private methods
    'Constructor
    'Destructor
#Region "IPACTwareDescriptor"

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return CCLASSID_DOCOL
        End Get
    End Property
#End Region


#Region "IPACTwareInfomation"
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return "PACTware Deviceobject collection"
        End Get
    End Property

#End Region

#Region "IPACTwareCollection"
    Public ReadOnly Property Count() As Integer Implements IPACTwareDeviceCollection.Count
        Get
            ' Any exception, including one from a collection that Dispose has released, is shown,
            ' and 0 is returned.
            Dim retval As Integer = 0
            Try
                TraceIn()
                retval = m_Collection.Count
                TraceOut()
            Catch ex As Exception
                ShowException(ex)
            End Try

            Return retval
        End Get
    End Property

    Function Item(ByVal index As Object) As IPACTwareDevice Implements IPACTwareDeviceCollection.Item
        Dim retval As IPACTwareDevice = Nothing

        Try
            TraceIn()
            ' A string index is looked up as a key and a number as a 1-based position. An
            ' unknown key or a bad position is reported through ShowException and yields
            ' Nothing.
            retval = CType(m_Collection.Item(index), IPACTwareDevice)
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try

        Return retval
    End Function

#End Region


    'Constructor
    Public Sub New()

    End Sub

    'Destructor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim fOK As Boolean = False

        fOK = True
        If fOK Then m_Collection = Nothing

        Return fOK
    End Function
    'Private Sub

    'Private Function


    'Friend Sub

    'Friend Function


    'Public Property


    'Public Sub


    'Public Function

End Class

''' <summary>
''' Read-only record of one reported error: the reporting object, its text, the local time it was
''' created and a new GUID as its id.
''' </summary>
Public Class clsErrorDescriptor
    Inherits clsPWBase
    Implements IPACTwareErrorDescriptor

    'Private Class
    'Private properties
    Private m_Description As String

    Private m_TimeStamp As Date 'Zeitstempel 
    Private m_Id As String 'ID des Fehlereintrages(GLOBALLY_UNIQUE_IDENTIFIER)
    Private m_Source As IPACTwareDescriptor 'Object, in dem der Fehler auftrat

    'Private methods
    'Constructor
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stamps the local time and a new GUID in the default 36-character hyphenated form. The
    ''' parameterless constructor sets none of these, leaving Nothing and the default Date.
    ''' </summary>
    Public Sub New(ByVal source As IPACTwareDescriptor,
                   ByVal description As String)

        m_Source = source
        m_Description = description
        m_TimeStamp = Now
        m_Id = Guid.NewGuid.ToString

    End Sub

    'Destructor
    'Private Sub

    'Private Function


    'Friend Sub

    'Friend Function

    'Public Property

    ''' <summary>
    ''' Der Fehlertext.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IPACTwareErrorDescriptor.Description
        Get
            Return m_Description
        End Get
    End Property

    ''' <summary>
    ''' ID, eindeutige GID.
    ''' </summary>
    Public ReadOnly Property Id() As String Implements IPACTwareErrorDescriptor.Id
        Get
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' Objekt, von dem der Fehler gemeldet
    ''' wurde. 
    ''' </summary>
    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IPACTwareErrorDescriptor.Source
        Get
            Return m_Source
        End Get
    End Property

    ''' <summary>
    ''' Der Zeitstempel.
    ''' </summary>

    Public ReadOnly Property TimeStamp() As DateTime Implements IPACTwareErrorDescriptor.TimeStamp
        Get
            Return m_TimeStamp
        End Get
    End Property
End Class


''' <summary>
''' Implementierung des LogDescriptors.
''' </summary>
Public Class clsLogDescriptor
    Inherits clsPWBase
    Implements IPACTwareLogDescriptor
    Implements IPACTwareLogDescriptor3

#Region "Class Variables"
    'Private Class
    'Private properties
    Private m_Description As String
    Private m_TimeStamp As Date
    Private m_Source As IPACTwareDescriptor
    Private m_Destination As IPACTwareDescriptor
    Private m_Typ As PACTwareEnumLogTyp

#End Region


    'Private methods
    'Constructor
    Public Sub New()
        ' The timestamp is taken here and not in Init, so it marks when the descriptor was
        ' created.
        m_TimeStamp = Now
    End Sub


    'Destructor
    'Private Sub

    'Private Function

    Friend Sub Init(ByVal source As IPACTwareDescriptor,
                    ByVal destination As IPACTwareDescriptor,
                    ByVal description As String,
                    ByVal typ As PACTwareEnumLogTyp)
        ' Fills the remaining fields after construction; until it is called, Source, Destination
        ' and Description are Nothing and Typ holds the enum's value 0.
        m_Source = source
        m_Destination = destination
        m_Description = description
        m_Typ = typ
    End Sub

    'Public Property

    ''' <summary>
    ''' Zielobjekt.
    ''' </summary>
    Public ReadOnly Property Destination() As IPACTwareDescriptor Implements IPACTwareLogDescriptor.Destination, IPACTwareLogDescriptor3.Destination
        Get
            ' Each property body serves the same member of IPACTwareLogDescriptor and of
            ' IPACTwareLogDescriptor3, so both interface views return the same values.
            Return m_Destination
        End Get
    End Property

    ''' <summary>
    ''' Text.
    ''' </summary>
    Public ReadOnly Property IPACTwareLogDescriptor_Description() As String Implements IPACTwareLogDescriptor.Description, IPACTwareLogDescriptor3.Description
        Get
            Return m_Description
        End Get
    End Property

    ''' <summary>
    ''' ID.
    ''' </summary>
    Public ReadOnly Property IPACTwareLogDescriptor_Id() As String Implements IPACTwareLogDescriptor.Id, IPACTwareLogDescriptor3.Id
        Get
            ' There is no id field here: the object is cast to IPACTwareDescriptor and that
            ' implementation's id is returned.
            Return CType(Me, IPACTwareDescriptor).id
        End Get
    End Property

    ''' <summary>
    ''' Funktionsaufrufer.
    ''' </summary>
    Public ReadOnly Property IPACTwareLogDescriptor_Source() As IPACTwareDescriptor Implements IPACTwareLogDescriptor.Source, IPACTwareLogDescriptor3.Source
        Get
            Return m_Source
        End Get
    End Property

    ''' <summary>
    ''' Zeitstempel.
    ''' </summary>
    Public ReadOnly Property IPACTwareLogDescriptor_TimeStamp() As DateTime Implements IPACTwareLogDescriptor.TimeStamp, IPACTwareLogDescriptor3.TimeStamp
        Get
            Return m_TimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Logtyp.
    ''' </summary>
    Public ReadOnly Property IPACTwareLogDescriptor_Typ() As PACTwareEnumLogTyp Implements IPACTwareLogDescriptor.Typ, IPACTwareLogDescriptor3.Typ
        Get
            Return m_Typ
        End Get
    End Property

    'Friend Sub

    'Friend Function


    'Public Sub

End Class

''' <summary>
''' Read-only result of a project save, handed to listeners: the name, whether the save succeeded
''' and the SafeCopy flag, all fixed in the constructor.
''' </summary>
Public Class clsOnSaveProjectEventArgs
    Inherits clsBase
    Implements IOnSaveProjectEventArgs

    Private m_Name As String = ""
    Private m_Success As Boolean = False
    Private m_SafeCopy As Boolean = False

    'Private Class
    'Private properties


    'Private methods
    'Constructor
    Public Sub New(ByVal name As String, ByVal success As Boolean,
                   ByVal safecopy As Boolean)
        m_Name = name
        m_SafeCopy = safecopy
        m_Success = success
    End Sub

    'Destructor
    'Private Sub

    'Private Function

    'Friend Sub

    'Friend Function


    'Public Property


    'Public Sub


    'Public Function

#Region "IOnSaveProjectEventArgs"
    Public ReadOnly Property Name() As String Implements IOnSaveProjectEventArgs.Name
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property SafeCopy() As Boolean Implements IOnSaveProjectEventArgs.SafeCopy
        Get
            Return m_SafeCopy
        End Get
    End Property

    Public ReadOnly Property Success() As Boolean Implements IOnSaveProjectEventArgs.Success
        Get
            Return m_Success
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Carries the object that a project node action concerns, together with its PACTwareEnumSuccess
''' result.
''' </summary>
Public Class clsProjectNodeActionEventArgs
    Inherits clsBase
    Implements IProjectNodeActionEventArgs

    Private m_Source As IPACTwareDescriptor = Nothing
    Private m_Success As PACTwareEnumSuccess

#Region "Class Construction"
    Public Sub New(ByVal source As IPACTwareDescriptor, ByVal success As PACTwareEnumSuccess)
        m_Source = source
        m_Success = success
    End Sub

    ''' <summary>
    ''' Clears the Source reference so that it reads Nothing after disposal; Success keeps its
    ''' value.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_Source = Nothing
        Return True
    End Function
#End Region

#Region "Implementierung IProjectNodeActionEventArgs"
    Public ReadOnly Property Source() As IPACTwareDescriptor Implements IProjectNodeActionEventArgs.Source
        Get
            Return m_Source
        End Get
    End Property

    Public ReadOnly Property Success() As PACTwareEnumSuccess Implements IProjectNodeActionEventArgs.Success
        Get
            Return m_Success
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Allowed and Handled are the only writable members, so handlers answer through them; the source,
''' catalogue node, exchange node and RefId are fixed in the constructor.
''' </summary>
Public Class clsExchangeProjectNodeAllowedEventArgs
    Inherits clsBase
    Implements IExchangeProjectNodeAllowedEventArgs

#Region "Class Variables"
    ''' <summary>
    ''' Allowed starts True and Handled starts False, so these are the values read back when no
    ''' handler changes them.
    ''' </summary>
    Private m_Allowed As Boolean = True
    Private m_Handled As Boolean = False

    Private m_Source As IPACTwareDescriptor = Nothing
    Private m_CatalogueNode As IPACTwareCatalogueNode = Nothing
    Private m_ExchangeNode As IPACTwareProjectNode = Nothing
    Private m_RefId As String = ""
#End Region

#Region "Class Construction"
    Public Sub New(ByVal source As IPACTwareDescriptor,
                       ByVal cataloguenode As IPACTwareCatalogueNode,
                       ByVal exchangenode As IPACTwareProjectNode,
                       ByVal refid As String)
        m_Source = source
        m_CatalogueNode = cataloguenode
        m_ExchangeNode = exchangenode
        m_RefId = refid
    End Sub
#End Region


#Region "Implementierung IExchangeProjectNodeAllowedEventArgs"
    Public Property Allowed() As Boolean Implements IExchangeProjectNodeAllowedEventArgs.Allowed
        Get
            Return m_Allowed
        End Get
        Set(ByVal value As Boolean)
            m_Allowed = value
        End Set
    End Property

    Public Property Handled() As Boolean Implements IExchangeProjectNodeAllowedEventArgs.Handled
        Get
            Return m_Handled
        End Get
        Set(ByVal value As Boolean)
            m_Handled = value
        End Set
    End Property

    ReadOnly Property Source() As IPACTwareDescriptor Implements IExchangeProjectNodeAllowedEventArgs.Source
        Get
            Return m_Source
        End Get
    End Property

    Public ReadOnly Property CatalogueNode() As IPACTwareCatalogueNode Implements IExchangeProjectNodeAllowedEventArgs.CatalogueNode
        Get
            Return m_CatalogueNode
        End Get
    End Property

    Public ReadOnly Property ExchangeNode() As IPACTwareProjectNode Implements IExchangeProjectNodeAllowedEventArgs.ExchangeNode
        Get
            Return m_ExchangeNode
        End Get
    End Property

    Public ReadOnly Property RefId() As String Implements IExchangeProjectNodeAllowedEventArgs.RefId
        Get
            Return m_RefId
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Holder pairing a reference id with a project node id and a success flag, with no IPACTware
''' interface behind it.
''' </summary>
Public Class clsProjectnodeCallbackDataSet
    Inherits clsBase

    Private m_Refid As String = ""
    Private m_PrjnodeId As String = ""
    Private m_Success As Boolean = False

    Public Sub New(ByVal refid As String, ByVal prjnodeid As String, ByVal success As Boolean)
        m_Refid = refid
        m_PrjnodeId = prjnodeid
        m_Success = success
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        ' Clears both ids before passing disposal on to the base class; Success keeps its value.
        m_PrjnodeId = ""
        m_Refid = ""
        Return MyBase.Dispose(disposing)
    End Function

    Public ReadOnly Property Refid() As String
        Get
            Return m_Refid
        End Get
    End Property

    Public ReadOnly Property Success() As Boolean
        Get
            Return m_Success
        End Get
    End Property
    Public ReadOnly Property PrjNodeId() As String
        Get
            Return m_PrjnodeId
        End Get
    End Property

End Class

''' <summary>
''' Plant nodes keyed by descriptor id, with Friend Add and Remove and an Item that accepts either
''' an id or a 1-based position.
''' </summary>
Public Class clsPlantNodeCollection
    Inherits clsPWBase
    Implements IPACTwarePlantNodeCollection3

    'Private Class
    'Private properties
    Private m_PlantNodeCol As New clsCollection

    'Private methods
    'Constructor
    Public Sub New()

    End Sub
    'Destructor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim fOK As Boolean = False

        fOK = True
        If fOK Then m_PlantNodeCol = Nothing

        Return fOK
    End Function

    'Private Sub

    'Private Function


    'Friend Sub
    Friend Sub Add(ByVal node As IPACTwarePlantNode3)
        Dim desc As IPACTwareDescriptor = node
        m_PlantNodeCol.Add(node, desc.id)
    End Sub

    Friend Sub Remove(ByVal node As IPACTwarePlantNode3)
        Dim desc As IPACTwareDescriptor = node
        m_PlantNodeCol.Remove(desc.id)
    End Sub

    'Friend Function

    'Public Property

    'Public Sub

    'Public Function
    Public ReadOnly Property Count() As Integer Implements IPACTwarePlantNodeCollection3.Count
        Get
            Return m_PlantNodeCol.Count()
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an id that is not present or a position outside 1 to Count. A String
    ''' scans all entries and returns the first one carrying that id.
    ''' </summary>
    Public Function Item(ByVal index As Object) As IPACTwarePlantNode3 Implements IPACTwarePlantNodeCollection3.Item
        Dim fnd As IPACTwarePlantNode3 = Nothing
        If TypeOf index Is String Then
            For I As Integer = 1 To m_PlantNodeCol.Count()
                If CType(m_PlantNodeCol.Item(I), IPACTwareDescriptor).id = index Then
                    fnd = CType(m_PlantNodeCol.Item(I), IPACTwarePlantNode3)
                    Exit For
                End If
            Next
        ElseIf index > 0 And index <= m_PlantNodeCol.Count Then
            fnd = CType(m_PlantNodeCol.Item(index), IPACTwarePlantNode3)
        End If
        Return fnd
    End Function

End Class

''' <summary>
''' Project nodes keyed by descriptor id. Unlike the plant and provider collections, Count and Item
''' check IsDisposed first and return 0 or Nothing after disposal.
''' </summary>
Public Class clsProjectNodeCollection
    Inherits clsPWBase
    Implements IPACTwareProjectNodeCollection


    'Private Class
    'Private properties
    Private m_ProjectNodeCol As New clsCollection

    'Private methods
    'Constructor
    Public Sub New()

    End Sub
    'Destructor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim fOK As Boolean = False

        fOK = True
        If fOK Then m_ProjectNodeCol = Nothing

        Return fOK
    End Function

    'Private Sub

    'Private Function


    'Friend Sub
    Friend Function GetClonedCol() As clsCollection
        Return CType(m_ProjectNodeCol.Clone, clsCollection)
    End Function

    Friend Sub Add(ByVal ProjectNode As IPACTwareProjectNode)
        Dim desc As IPACTwareDescriptor = ProjectNode
        m_ProjectNodeCol.Add(ProjectNode, desc.id)
    End Sub

    Friend Sub Remove(ByVal ProjectNode As IPACTwareProjectNode)
        Dim desc As IPACTwareDescriptor = ProjectNode
        m_ProjectNodeCol.Remove(desc.id)
    End Sub

    'Friend Function


    'Public Property

    'Public Sub

    'Public Function
    Public ReadOnly Property Count() As Integer Implements IPACTwareProjectNodeCollection.Count
        Get
            Dim anzahl As Integer = 0

            ' Checking IsDisposed avoids reading m_ProjectNodeCol after Dispose has set it to
            ' Nothing.
            If Not IsDisposed Then anzahl = m_ProjectNodeCol.Count()
            Return anzahl
        End Get
    End Property

    Public Function Item(ByVal index As Object) As IPACTwareProjectNode Implements IPACTwareProjectNodeCollection.Item
        Dim retval As IPACTwareProjectNode = Nothing

        If Not IsDisposed Then
            If TypeOf index Is String Then
                Dim desc As IPACTwareDescriptor
                For I As Long = 1 To m_ProjectNodeCol.Count
                    desc = CType(m_ProjectNodeCol.Item(I), IPACTwareDescriptor)
                    ' Entries that are Nothing are skipped; AndAlso stops before reading id from
                    ' them.
                    If Not desc Is Nothing AndAlso desc.id = index Then
                        retval = CType(desc, IPACTwareProjectNode)
                        Exit For
                    End If
                Next
            ElseIf index > 0 And index <= m_ProjectNodeCol.Count Then
                retval = CType(m_ProjectNodeCol.Item(index), IPACTwareProjectNode)
            End If
        End If
        Return retval
    End Function

End Class

#End Region
