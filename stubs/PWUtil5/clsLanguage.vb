' Stand-in for the utility library PWUtil5: translations and the control base of the kernel's windows.

''' <summary>
''' Translations of one language, read from the file "lcid.lng" in the given folder: lines
''' "[section]" and "key=text". A missing file or entry gives the default.
''' </summary>
Public Class clsLanguage
    Private ReadOnly m_Folder As String
    Private m_Lcid As Integer
    Private m_Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal folder As String, ByVal lcid As Integer)
        m_Folder = folder
        SetLanguageLcid(lcid, True)
    End Sub

    ''' <summary>Switches to another language; with force the file is read again even for the same one.</summary>
    Public Sub SetLanguageLcid(ByVal lcid As Integer, ByVal force As Boolean)
        If lcid = m_Lcid AndAlso Not force Then Exit Sub
        m_Lcid = lcid
        Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim file As String = Path.Combine(m_Folder, lcid & ".lng")
        If IO.File.Exists(file) Then
            Dim section As String = ""
            For Each line As String In IO.File.ReadAllLines(file)
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    texts(section & "|" & line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
                End If
            Next
        End If
        m_Texts = texts
    End Sub

    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultvalue As String) As String
        Dim text As String = Nothing
        If m_Texts.TryGetValue(section & "|" & key, text) Then Return text
        Return defaultvalue
    End Function

    ''' <summary>The help file of the language, relative to the program folder.</summary>
    Public ReadOnly Property Helpfile As String
        Get
            Return GetString("Help", "File", m_Lcid & ".chm")
        End Get
    End Property
End Class

''' <summary>
''' Applies the translations of section TypeName(control) to the texts of its child controls, by
''' control name; the text a control had at construction is the default.
''' </summary>
Public Class clsControlLanguageHelper
    Private ReadOnly m_Language As clsLanguage
    Private ReadOnly m_Control As Control
    Private ReadOnly m_Excluded As IList(Of Control)
    Private ReadOnly m_Defaults As New Dictionary(Of Control, String)

    Public Sub New(ByVal language As clsLanguage, ByVal control As Control, ByVal excluded As IList(Of Control))
        m_Language = language
        m_Control = control
        m_Excluded = excluded
        For Each child As Control In m_Control.Controls
            m_Defaults(child) = child.Text
        Next
    End Sub

    Public Sub Update()
        For Each child As Control In m_Defaults.Keys
            If m_Excluded Is Nothing OrElse Not m_Excluded.Contains(child) Then
                child.Text = m_Language.GetString(TypeName(m_Control), child.Name, m_Defaults(child))
            End If
        Next
    End Sub
End Class

''' <summary>
''' The base of a control that the frame shows in a window: the frame initialises it with its
''' window, its source and the language, then it is shown; Unload asks it before it closes.
''' </summary>
Public Class ctrlPWBase
    Inherits UserControl

    Private m_Wnd As IPACTwareWindow
    Private m_Source As Object
    Private m_LanguageId As Integer

    Public Function Initialize(ByVal window As IPACTwareWindow, ByVal source As Object, ByVal language As Integer) As Boolean
        m_Wnd = window
        m_Source = source
        m_LanguageId = language
        Dim initialized As Boolean = OnInitialized()
        If initialized Then OnLanguage()
        Return initialized
    End Function

    Public Function Unload() As Boolean
        Return OnUnload()
    End Function

    Protected ReadOnly Property Wnd As IPACTwareWindow
        Get
            Return m_Wnd
        End Get
    End Property

    Public ReadOnly Property Source As Object
        Get
            Return m_Source
        End Get
    End Property

    Public Shadows ReadOnly Property Language As Integer
        Get
            Return m_LanguageId
        End Get
    End Property

    Protected Overridable Function OnInitialized() As Boolean
        Return True
    End Function

    Protected Overridable Sub OnLanguage()
    End Sub

    Protected Overridable Function OnUnload() As Boolean
        Return True
    End Function
End Class
