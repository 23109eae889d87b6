' Runs a caller-supplied action while reporting its progress, optionally in a progress window.
' Start either opens the window, whose Window_Loaded handler fires the callback with START, or,
' when not verbose, queues the START callback through the GUI invoker. The action then calls
' SetState, which forwards a percentage and status text to the window and returns False once the
' run counts as cancelled. A Cancel button click or a close request asks the callback with
' STOPVALID whether stopping is allowed. Dispose and UnloadWindow detach the close handler before
' dropping the window.
Imports System.ComponentModel
Imports PWID
Imports PWID.EventArgs
Imports PWID.Interfaces
Imports PWUtil5
Imports PWUtil5.AsyncActionHelper

Public Class clsProgressAction
	Inherits clsPWBase

	''' <summary>
	''' callback handler
	''' </summary>
	''' <returns>true if no error occured</returns>
	Public Delegate Function ActionCallback(state As clsProgressAction.CALLBACK_TYPE, data As Object) As Boolean
	Public Delegate Sub UpdateProgressDelegate()

	Public Enum CALLBACK_TYPE
		START = 1
		STOPVALID = 2
	End Enum

	''' <summary>
	''' With verbose False no window is ever shown; with showpercentprogress False, SetState always
	''' sends 0 percent.
	''' </summary>
	Public Sub New(callback As clsProgressAction.ActionCallback, data As Object, title As String, Optional showpercentprogress As Boolean = True, Optional verbose As Boolean = True)
		m_ShowPercentProgress = showpercentprogress
		m_ActionCallback = callback
		m_CallbackData = data
		m_Title = title
		m_Verbose = verbose
	End Sub

	Protected Overrides Function Dispose(disposing As Boolean) As Boolean
		m_ActionCallback = Nothing
		m_CallbackData = Nothing
		' Detaching first stops a later close request from invoking the callback on a disposed
		' object.
		If m_PWWindow IsNot Nothing Then RemoveHandler m_PWWindow.UnloadValidEvent, AddressOf Window_UnloadValidEvent
		m_PWWindow = Nothing
		Return MyBase.Dispose(disposing)
	End Function

	Public ReadOnly Property WindowTitle() As String
		Get
			Return m_Title
		End Get
	End Property
	Public ReadOnly Property CurrentValue() As Int64
		Get
			Return m_CurrentVal
		End Get
	End Property

	Private m_ShowPercentProgress As Boolean
	Private m_ActionCallback As ActionCallback
	Private m_CallbackData As Object
	Private m_Title As String
	Private m_Verbose As Boolean
	Public Function UnloadWindow() As Boolean
		If m_PWWindow IsNot Nothing Then
			RemoveHandler m_PWWindow.UnloadValidEvent, AddressOf Window_UnloadValidEvent
			AsyncActionHelper.UnloadWindow(m_PWWindow)
			' Clearing the window makes any later verbose SetState treat the run as cancelled.
			m_PWWindow = Nothing
		End If
	End Function

	''' <summary>
	''' Verbose mode returns True when the window call yields a nonempty result; otherwise True when
	''' the invoker accepts the START callback.
	''' </summary>
	Public Function Start() As Boolean
		Dim res As Boolean = False
		If m_Verbose Then

			Dim ar As IAsyncResult = Nothing
			ar = PWPOUiKernel.BeginShowProgressWindow(clsGuid.GetGuid(False), Me, m_Title, AddressOf Window_Loaded, Nothing, Nothing)
			If ar IsNot Nothing Then
				res = PWPOUiKernel.EndShowProgressWindow(ar) <> ""
			End If
		Else
			If PWPOGuiInvoke.BeginInvoke(m_ActionCallback, New Object() {clsProgressAction.CALLBACK_TYPE.START, m_CallbackData}) IsNot Nothing Then
				res = True
			End If
		End If
		Return res
	End Function

	Private m_Value As Long
	Private m_StateStr As String
	Private m_MaxVal As Long
	Private m_CurrentVal As Long
	''' <summary>
	''' Set this before any SetState that shows a percentage, because it is the divisor.
	''' </summary>
	Public WriteOnly Property Max() As Int64
		Set(value As Int64)
			m_MaxVal = value
		End Set
	End Property

	Public Function SetState(ByRef Value As Int64, ByRef statestr As String) As Boolean
		m_CurrentVal = Value
		If m_Verbose Then
			Dim pc As Single = 0
			If m_ShowPercentProgress Then
				' For example, Max 200 and Value 50 give 50 / 200 * 100 = 25 percent.
				pc = CSng(Value / m_MaxVal * 100.0R)
			End If
			If m_PWWindow IsNot Nothing Then
				m_PWWindow.BeginProgress(pc, statestr, Nothing, Nothing)
			Else
				' In verbose mode a missing window means it was closed or never loaded, so the run
				' counts as cancelled.
				m_Cancel = True
			End If
		End If

		Return Not m_Cancel
	End Function

	Private m_Cancel As Boolean
	Public ReadOnly Property UserCancel() As Boolean
		Get
			Return m_Cancel
		End Get
	End Property


	Private m_PWWindow As IPACTwareWindow
	Private m_ProgressControl As ctrlProgress

	''' <summary>
	''' The progress control of the window: its Cancel button asks the action whether to stop, as
	''' closing the window does; when it stops, the next SetState returns False.
	''' </summary>
	Public Sub OnProgressControlInitialised(ctrl As ctrlProgress)
		m_ProgressControl = ctrl
		AddHandler m_ProgressControl.btCancel.Click, AddressOf ProgressControl_Cancel
	End Sub

	Private Sub ProgressControl_Cancel(sender As Object, e As System.EventArgs)
		' The callback's STOPVALID answer is stored as the cancel flag, so a False answer also
		' clears an earlier cancel.
		m_Cancel = m_ActionCallback.Invoke(CALLBACK_TYPE.STOPVALID, m_CallbackData)
	End Sub

	Public Sub Window_Loaded(sender As Object, e As PACTwareEventWindowArgs)
		' The window can finish loading after Dispose; the early exit keeps the cleared callback
		' from being invoked.
		If IsDisposed Then Exit Sub
		Try
			PWDebug.TraceIn()
			' The window is stored before START so that SetState calls made inside the callback
			' reach it.
			m_PWWindow = e.Window
			AddHandler m_PWWindow.UnloadValidEvent, AddressOf Window_UnloadValidEvent
			m_ActionCallback.Invoke(clsProgressAction.CALLBACK_TYPE.START, m_CallbackData)
			PWDebug.TraceOut(Nothing)
		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	Public Sub Window_UnloadValidEvent(sender As Object, e As PACTwareEventCancelBaseArgs)
		Try
			PWDebug.TraceIn()
			' A False answer to STOPVALID keeps the window open; a True one lets it close, and the
			' next SetState reports the cancel.
			If Not m_ActionCallback.Invoke(CALLBACK_TYPE.STOPVALID, m_CallbackData) Then
				' This assumes the event arguments derive from CancelEventArgs; setting Cancel
				' keeps the window open.
				DirectCast(e, CancelEventArgs).Cancel = True
			Else
				m_PWWindow = Nothing
			End If
			PWDebug.TraceOut(Nothing)
		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub
End Class
