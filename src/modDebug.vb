' Collects diagnostics into two kinds of sink: a late-bound trace object and the PWBOLog and
' PWBOError objects. SetDebugState must run first, because it sets the name, the debug switch and
' the clsDebug instance that the other methods use. ShowData is the single output path, and
' ShowException and every Trace method write through it. TraceIn and TraceFDTIn raise a shared
' nesting depth, and TraceOut and TraceFDTOut lower it. That depth indents only the trace object's
' lines.
Option Explicit On

Imports PWID
Imports PWUtil4

Module modDebug

    ''' <summary>
    ''' These protocol types are what ShowData expects. It maps PROT_ERROR to ERR, PROT_TRACE to MSG
    ''' and any other value, PROT_INFO included, to NON.
    ''' </summary>
    Public Const PROT_INFO As Integer = 0
    Public Const PROT_ERROR As Integer = 1
    Public Const PROT_TRACE As Integer = 2

    Dim m_Name As String
    Private m_DebugClass As clsDebug

    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As Int32, ByVal lpWindowName As String) As Integer

    ''' <summary>
    ''' If a call on this object throws, ShowData sets it to Nothing, so later calls skip it.
    ''' </summary>
    Dim m_TracObj As Object = Nothing
    Dim m_DebugActive As Boolean = False
    ''' <summary>
    ''' This is the number of spaces put before trace-object lines. For example, after two unmatched
    ''' TraceIn calls each message starts with two spaces.
    ''' </summary>
    Dim m_StackDepth As Integer = 0

    ''' <summary>
    ''' Debug-Modul initialisieren
    ''' <param name="active">true when debugging is activated</param>
    ''' </summary>
    Friend Sub SetDebugState(ByVal active As Boolean)
        Dim ass As System.Reflection.Assembly
        ass = System.Reflection.Assembly.GetCallingAssembly
        m_Name = ass.FullName
        ' NextString splits the full name on ","; the first field of an assembly full name is its
        ' simple name.
        m_Name = clsStringUtil.NextString(m_Name, ",", "", False)
        ' ShowData and ShowException pass this instance as the sender. Before this line runs,
        ' ShowException hands Nothing to PWBOError.Add.
        m_DebugClass = New clsDebug
        m_DebugActive = active
    End Sub

    ''' <summary>
    ''' exception anzeigen
    ''' </summary>
    ''' <param name="exp">exception</param>
    Public Sub ShowException(ByVal exp As Exception)
        ' Any failure while reporting is swallowed, so ShowException never throws into the caller's
        ' catch block.
        Try

            ' Frame 1 is the method that called ShowException, so the report names the method that
            ' caught the error, not this one.
            Dim StackFrame As New System.Diagnostics.StackFrame(1)
            ' This stays True only if PWBOError exists and Add succeeds. Otherwise the report
            ' falls back to a message box.
            Dim ok As Boolean = True
            Dim m As System.Reflection.MethodBase = StackFrame.GetMethod

            If m_DebugActive Then
                ' This goes to the trace sinks only when debugging is on. The error report below
                ' happens either way.
                ShowData(PROT_ERROR, "ERROR: " + exp.Message)
            End If

            If Not PWBOError Is Nothing Then
                Try

                    PWBOError.Add(m_DebugClass, "!!!!! Unhandled PACTware Exception !!!!" + ControlChars.CrLf + ControlChars.CrLf + "METHOD: " + m.ReflectedType.Name + "->" + m.Name + ControlChars.CrLf + "ERROR : " + exp.ToString)
                Catch

                    ok = False

                End Try

            Else

                ok = False

            End If

            If Not ok Then
                MsgBox("!!!!! Unhandled PACTware Exception !!!!" + ControlChars.CrLf + ControlChars.CrLf + "METHOD: " + m.ReflectedType.Name + "->" + m.Name + ControlChars.CrLf + "ERROR : " + exp.ToString, MsgBoxStyle.Information)
            End If

        Catch

        End Try

    End Sub ' ShowException

    ''' <summary>
    ''' trace-Data ausgeben
    ''' <param name="typ">protocol typ</param>
    ''' <param name="datastr">protokollierende Daten</param>
    ''' </summary>
    Public Sub ShowData(ByVal typ As Integer, ByVal datastr As String)
        ' While debugging is off, every trace and log call does nothing.
        If m_DebugActive Then
            Dim LogType As PACTwareEnumLogTyp

            Try
                If Not m_TracObj Is Nothing Then
                    ' Only the trace object gets the indented text. PWBOLog receives datastr
                    ' unchanged.
                    m_TracObj.ShowData(m_Name, typ, Space(m_StackDepth) + datastr)
                End If
            Catch
                m_TracObj = Nothing
            End Try

            If Not PWBOLog Is Nothing Then
                Select Case typ
                    Case PROT_ERROR
                        LogType = PACTwareEnumLogTyp.ERR

                    Case PROT_TRACE
                        LogType = PACTwareEnumLogTyp.MSG

                    Case Else
                        LogType = PACTwareEnumLogTyp.NON
                End Select
                PWBOLog.Add(m_DebugClass, LogType, datastr)
            End If
        End If
    End Sub ' ShowData


    ''' <summary>
    ''' beim Eingang von FDT-Funktionen aufrufen
    ''' <param name="text">trace-Text</param>
    ''' </summary>
    Public Sub TraceFDTIn(ByVal text As String)
        If m_DebugActive Then
            Try
                ShowData(PROT_TRACE, "+FDT->" + text)
                ' The depth rises after the entry line is written, so the entry sits at the outer
                ' level and lines inside the call are one space deeper.
                m_StackDepth += 1
            Catch

            End Try
        End If


    End Sub ' TraceFDTIn

    ''' <summary>
    ''' beim Eingang von Funktionen aufrufen
    ''' </summary>
    Public Sub TraceIn()
        If m_DebugActive Then
            Try
                Dim m As System.Reflection.MethodBase
                ' Frame 1 is the method that called TraceIn, so the line names the traced method.
                Dim StackFrame As New System.Diagnostics.StackFrame(1)

                m = StackFrame.GetMethod
                ShowData(PROT_TRACE, "+" + m.ReflectedType.Name + "->" + m.Name)
                m_StackDepth += 1
            Catch

            End Try
        End If


    End Sub ' TraceIn


    ''' <summary>
    ''' beim Verlassen von Funktionen aufrufen
    ''' <param name="debugtime">debug time class or nothing</param>
    ''' </summary>
    Public Sub TraceOut(Optional ByVal debugtime As clsTimeMeasure = Nothing)
        If m_DebugActive Then
            Try
                Dim m As System.Reflection.MethodBase
                Dim StackFrame As New System.Diagnostics.StackFrame(1)

                ' The depth drops before the line is written, so the exit line lines up with its
                ' matching entry. An unmatched call goes from 0 to -1 and is clamped back to 0,
                ' which keeps Space's argument non-negative.
                m_StackDepth -= 1
                If m_StackDepth < 0 Then
                    m_StackDepth = 0
                End If
                m = StackFrame.GetMethod
                Dim meth_name As String = m.ReflectedType.Name + "->" + m.Name
                If Not debugtime Is Nothing Then
                    ' A timing object adds its text in brackets after the method name.
                    meth_name += " (" + debugtime.ToString + ")"
                End If
                ShowData(PROT_TRACE, "-" + meth_name)
            Catch

            End Try
        End If


    End Sub ' TraceOut

    ''' <summary>
    ''' beim Verlassen von FDT-Funktionen aufrufen
    ''' <param name="text">trace-Text</param>
    ''' </summary>
    Public Sub TraceFDTOut(ByVal text As String)
        If m_DebugActive Then
            Try
                ' This uses the same decrement and clamp as TraceOut, so FDT exit lines line up
                ' with their TraceFDTIn entries.
                m_StackDepth -= 1
                If m_StackDepth < 0 Then
                    m_StackDepth = 0
                End If
                ShowData(PROT_TRACE, "-FDT->" + text)
            Catch

            End Try
        End If


    End Sub ' TraceFDTOut


End Module
