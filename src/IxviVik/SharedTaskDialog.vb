Option Explicit On
Option Infer On
Option Strict Off

Imports QueryDesigner
#Region " Imports "

Imports System.Runtime.InteropServices

#End Region ' Imports

Namespace Global.IxviVik

''' <summary>
''' Static helper around the comctl32 TaskDialogIndirect call. The private constructor stops
''' instances, so every member is Shared.
''' </summary>
Public NotInheritable Class SharedTaskDialog

#Region " Native "

	''' <summary>
	''' Flag, button and message values as defined for TASKDIALOGCONFIG. TDM_CLICK_BUTTON is WM_USER
	''' (1024) + 102 = 1126.
	''' </summary>
	Private Const TDF_USE_HICON_MAIN As UInteger = 2UI
	Private Const TDF_ALLOW_DIALOG_CANCELLATION As UInteger = 8UI
	Private Const TDF_CALLBACK_TIMER As UInteger = 2048UI
	Private Const TDF_POSITION_RELATIVE_TO_WINDOW As UInteger = 4096UI
	Private Const TDCBF_OK_BUTTON As UInteger = 1UI
	Private Const TDCBF_YES_BUTTON As UInteger = 2UI
	Private Const TDCBF_NO_BUTTON As UInteger = 4UI
	Private Const TDCBF_CANCEL_BUTTON As UInteger = 8UI
	Private Const TDCBF_RETRY_BUTTON As UInteger = 16UI
	Private Const TDN_TIMER As UInteger = 4UI
	Private Const TDM_CLICK_BUTTON As UInteger = 1126UI

	''' <summary>
	''' pnButton receives the id of the button that closed the dialog. A negative return is a
	''' failure HRESULT.
	''' </summary>
	<DllImport("comctl32.dll", EntryPoint:="TaskDialogIndirect", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
	Private Shared Function NativeTaskDialogIndirect(ByRef pTaskConfig As TaskDialogConfig,
	ByRef pnButton As Integer,
	ByRef pnRadioButton As Integer,
	ByRef pfVerificationFlagChecked As Integer) As Integer
	End Function

	<DllImport("user32.dll", EntryPoint:="SendMessageW", ExactSpelling:=True)>
	Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
	End Function

	<DllImport("user32.dll", EntryPoint:="GetActiveWindow", ExactSpelling:=True)>
	Private Shared Function NativeGetActiveWindow() As IntPtr
	End Function

	''' <summary>
	''' Zero, an unowned dialog, where user32 is not there (e.g. under Mono).
	''' </summary>
	Private Shared Function GetActiveWindow() As IntPtr
	Try
		Return NativeGetActiveWindow()
	Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
		Return IntPtr.Zero
	End Try
	End Function

	''' <summary>
	''' Stands in for the task dialog where comctl32 is not there (e.g. under Mono): the same title,
	''' text, icon and buttons go through MessageBox, and its answer is the id of the button, whose
	''' values equal DialogResult's. A timeout does not close the message box.
	''' </summary>
	Private Shared Function TaskDialogIndirect(ByRef pTaskConfig As TaskDialogConfig,
	ByRef pnButton As Integer,
	ByRef pnRadioButton As Integer,
	ByRef pfVerificationFlagChecked As Integer) As Integer
	Try
		Return NativeTaskDialogIndirect(pTaskConfig, pnButton, pnRadioButton, pfVerificationFlagChecked)
	Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
		Dim buttons As MessageBoxButtons = MessageBoxButtons.OK
		Select Case pTaskConfig.CommonButtons
			Case TDCBF_OK_BUTTON Or TDCBF_CANCEL_BUTTON : buttons = MessageBoxButtons.OKCancel
			Case TDCBF_RETRY_BUTTON Or TDCBF_CANCEL_BUTTON : buttons = MessageBoxButtons.RetryCancel
			Case TDCBF_YES_BUTTON Or TDCBF_NO_BUTTON : buttons = MessageBoxButtons.YesNo
			Case TDCBF_YES_BUTTON Or TDCBF_NO_BUTTON Or TDCBF_CANCEL_BUTTON : buttons = MessageBoxButtons.YesNoCancel
		End Select
		If pTaskConfig.ButtonCount = 3UI Then buttons = MessageBoxButtons.AbortRetryIgnore
		Dim icon As MessageBoxIcon = MessageBoxIcon.None
		If pTaskConfig.MainIcon = SystemIcons.Error.Handle Then icon = MessageBoxIcon.Error
		If pTaskConfig.MainIcon = SystemIcons.Question.Handle Then icon = MessageBoxIcon.Question
		If pTaskConfig.MainIcon = SystemIcons.Warning.Handle Then icon = MessageBoxIcon.Warning
		If pTaskConfig.MainIcon = SystemIcons.Information.Handle Then icon = MessageBoxIcon.Information
		Dim defaultIndex As Integer = If(buttons = MessageBoxButtons.OK, 0, Math.Max(0, Array.IndexOf(TaskDialogButtonsArray(buttons), pTaskConfig.DefaultButton)))
		pnButton = CInt(MessageBox.Show(Control.FromHandle(pTaskConfig.ParentWindow), pTaskConfig.Content, pTaskConfig.WindowTitle, buttons, icon, CType(defaultIndex * 256, MessageBoxDefaultButton)))
		Return 0
	End Try
	End Function

#End Region ' Native

	''' <summary>
	''' -1 means "not loaded yet". Both the getter and the setter clamp to at least 1000, so the
	''' stored setting is read only once.
	''' </summary>
	Private Shared _messageTimeout As Integer = -1

	Private Sub New()
	End Sub

#Region " Properties "

	Public Shared Property MessageTimeout As Integer
	Get
		If _messageTimeout = -1 Then
			' Val of a missing or non-numeric setting gives 0, which the next line raises to the
			' 1000 ms floor.
			_messageTimeout = CInt(Val(GetSetting(StringTable.ReadString(12931), StringTable.ReadString(12931), StringTable.ReadString(13397), StringTable.ReadString(13426))))
			If _messageTimeout < 1000 Then _messageTimeout = 1000
		End If
		Return _messageTimeout
	End Get
	Set(ByVal value As Integer)
		' Only changes the value held in memory. Nothing is written back to the setting.
		_messageTimeout = value
		If _messageTimeout < 1000 Then _messageTimeout = 1000
	End Set
	End Property

#End Region ' Properties

#Region " MsgOk "

	Public Shared Sub MsgOk(ByVal Msg As String)
	MsgOk(Msg,MsgButtonsIconEnum.MsgInformation,String.Empty)
	End Sub

	Public Shared Sub MsgOk(ByVal Msg As String,ByVal DisplayIcon As MsgButtonsIconEnum)
	MsgOk(Msg,DisplayIcon,String.Empty)
	End Sub

	Public Shared Sub MsgOk(ByVal Msg As String,ByVal DisplayIcon As MsgButtonsIconEnum,ByVal sTitle As String)
	MsgOk(Msg,DisplayIcon,sTitle,Nothing)
	End Sub

	''' <summary>
	''' OK-only dialog with no return value. Esc and the close box are allowed, because any way of
	''' closing means the same thing.
	''' </summary>
	Public Shared Sub MsgOk(ByVal Msg As String,ByVal DisplayIcon As MsgButtonsIconEnum,ByVal sTitle As String,
	ByVal OwnerWindow As IWin32Window)

	Dim DialogTitle As String

	DialogTitle = sTitle
	If String.IsNullOrEmpty(DialogTitle) Then DialogTitle = StringTable.ReadString(12931)

	Application.UseWaitCursor = False ' stop the wait cursor from being displayed while the window is shown

	Dim AOwner As IWin32Window
	' An owner passed by the caller wins. Without one, GetActiveWindow is the last resort, and it
	' may return zero, which gives an unowned dialog.
	AOwner = If(OwnerWindow, DialogOwner())
	Dim hOwner As IntPtr
	hOwner = IntPtr.Zero
	If AOwner IsNot Nothing Then
		hOwner = AOwner.Handle
	Else
		hOwner = GetActiveWindow()
	End If

	Dim oIcon As Icon
	oIcon = Nothing
	Select Case DisplayIcon
		Case MsgButtonsIconEnum.MsgCritical
		oIcon = SystemIcons.Error
		Case MsgButtonsIconEnum.MsgQuestion
		oIcon = SystemIcons.Question
		Case MsgButtonsIconEnum.MsgExclamation
		oIcon = SystemIcons.Warning
		Case MsgButtonsIconEnum.MsgInformation
		oIcon = SystemIcons.Information
		' Any other icon value shows no main icon.
		Case Else ' do nothing
	End Select

	Dim tdc As TaskDialogConfig
	' Zeroes every field, so unused strings and pointers reach native code as null.
	tdc = Nothing
	' comctl32 checks cbSize against the layout it expects. Keep this line if fields are added or
	' reordered.
	tdc.Size = CType(Marshal.SizeOf(GetType(TaskDialogConfig)), UInt32)
	tdc.ParentWindow = hOwner
	tdc.Flags = TDF_POSITION_RELATIVE_TO_WINDOW Or TDF_ALLOW_DIALOG_CANCELLATION ' display above parent form
	tdc.CommonButtons = TDCBF_OK_BUTTON
	tdc.WindowTitle = DialogTitle
	tdc.Content = If(Msg, String.Empty)
	' DialogResult.OK is 1, the same as the native IDOK.
	tdc.DefaultButton = DialogResult.OK

	' set the icon

	If oIcon IsNot Nothing Then
		tdc.Flags = tdc.Flags Or TDF_USE_HICON_MAIN
		tdc.MainIcon = oIcon.Handle
	End If

	Try

	Dim iButton, iRadioButton As Integer
	Dim uResult As Integer

	uResult =
	TaskDialogIndirect(tdc, iButton, iRadioButton, Nothing) ' bring up window, wait here until it is closed
	' Only failure HRESULTs are negative. Success codes fall through.
	If uResult < 0 Then Marshal.ThrowExceptionForHR(uResult)
	Finally
	GC.KeepAlive(AOwner) ' make sure that AOwner doesn't go away too soon
	' The native call uses the raw HICON from the Icon object, so the object is kept reachable
	' until the dialog has closed.
	GC.KeepAlive(oIcon)

	End Try

	End Sub

#End Region ' MsgOk

#Region " MsgOkTimeout "

	Public Shared Sub MsgOkTimeout(ByVal Msg As String)
	MsgOkTimeout(Msg,MsgButtonsIconEnum.MsgInformation,String.Empty)
	End Sub

	Public Shared Sub MsgOkTimeout(ByVal Msg As String,ByVal DisplayIcon As MsgButtonsIconEnum)
	MsgOkTimeout(Msg,DisplayIcon,String.Empty)
	End Sub

	''' <summary>
	''' Like MsgOk, but clicks OK itself once MessageTimeout has elapsed. This variant always picks
	''' its owner through DialogOwner.
	''' </summary>
	Public Shared Sub MsgOkTimeout(ByVal Msg As String,ByVal DisplayIcon As MsgButtonsIconEnum,ByVal sTitle As String)

	Dim DialogTitle As String

	DialogTitle = sTitle
	If String.IsNullOrEmpty(DialogTitle) Then DialogTitle = StringTable.ReadString(12931)

	Application.UseWaitCursor = False ' stop the wait cursor from being displayed while the window is shown

	Dim AOwner As Form
	AOwner = DialogOwner()
	Dim hOwner As IntPtr
	hOwner = IntPtr.Zero
	If AOwner IsNot Nothing Then
		hOwner = AOwner.Handle
	Else
		hOwner = GetActiveWindow()
	End If

	Dim oIcon As Icon
	oIcon = Nothing
	Select Case DisplayIcon
		Case MsgButtonsIconEnum.MsgCritical
		oIcon = SystemIcons.Error
		Case MsgButtonsIconEnum.MsgQuestion
		oIcon = SystemIcons.Question
		Case MsgButtonsIconEnum.MsgExclamation
		oIcon = SystemIcons.Warning
		Case MsgButtonsIconEnum.MsgInformation
		oIcon = SystemIcons.Information
		Case Else ' do nothing
	End Select

	Dim oCb As TimeoutCloser
	' The closer presses OK (id 1) when the time runs out.
	oCb = New TimeoutCloser(MessageTimeout,DialogResult.OK)
	Dim oDc As TaskDialogCallback
	oDc = New TaskDialogCallback(AddressOf oCb.HandleDialogNotification)

	Dim tdc As TaskDialogConfig
	tdc = Nothing
	tdc.Size = CType(Marshal.SizeOf(GetType(TaskDialogConfig)), UInt32)
	tdc.ParentWindow = hOwner
	tdc.Flags =
	TDF_POSITION_RELATIVE_TO_WINDOW Or TDF_CALLBACK_TIMER Or
	TDF_ALLOW_DIALOG_CANCELLATION
	tdc.CommonButtons = TDCBF_OK_BUTTON
	tdc.WindowTitle = DialogTitle
	tdc.Content = If(Msg, String.Empty)
	tdc.DefaultButton = DialogResult.OK
	tdc.Callback = oDc
	' set the icon
	If oIcon IsNot Nothing Then
		tdc.Flags = tdc.Flags Or TDF_USE_HICON_MAIN
		tdc.MainIcon = oIcon.Handle
	End If

	Try

	Dim iButton, iRadioButton As Integer
	Dim uResult As Integer

	uResult =
	TaskDialogIndirect(tdc, iButton, iRadioButton, Nothing) ' bring up window, wait here until it is closed
	If uResult < 0 Then Marshal.ThrowExceptionForHR(uResult)
	Finally
	' Native code holds only a function pointer made from oDc. If the delegate were collected
	' while the dialog is up, the next timer notification would call freed memory.
	GC.KeepAlive(oDc)
	GC.KeepAlive(oCb)
	GC.KeepAlive(AOwner) ' make sure that AOwner doesn't go away too soon
	GC.KeepAlive(oIcon)

	End Try

	End Sub

#End Region ' MsgOkTimeout

#Region " MsgAbortRetryIgnore "

	Public Shared Function MsgAbortRetryIgnore(ByVal Msg As String) As MsgButtonsAbortRetryIgnoreEnum
	Return MsgAbortRetryIgnore(Msg,MsgButtonsAbortRetryIgnoreEnum.MsgResponseRetry,String.Empty)
	End Function

	Public Shared Function MsgAbortRetryIgnore(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsAbortRetryIgnoreEnum) As MsgButtonsAbortRetryIgnoreEnum
	Return MsgAbortRetryIgnore(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgAbortRetryIgnore(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsAbortRetryIgnoreEnum,
	ByVal sTitle As String) As MsgButtonsAbortRetryIgnoreEnum

	Return _
	DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.AbortRetryIgnore,False,MsgButtonsIconEnum.MsgQuestion)

	End Function

	Public Shared Function MsgAbortRetryIgnoreTimeout(ByVal Msg As String) As MsgButtonsAbortRetryIgnoreEnum
	Return MsgAbortRetryIgnoreTimeout(Msg,MsgButtonsAbortRetryIgnoreEnum.MsgResponseRetry,String.Empty)
	End Function

	Public Shared Function MsgAbortRetryIgnoreTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsAbortRetryIgnoreEnum) As MsgButtonsAbortRetryIgnoreEnum
	Return MsgAbortRetryIgnoreTimeout(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgAbortRetryIgnoreTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsAbortRetryIgnoreEnum,
	ByVal sTitle As String) As MsgButtonsAbortRetryIgnoreEnum

	Return _
	DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.AbortRetryIgnore,True,MsgButtonsIconEnum.MsgQuestion)

	End Function

#End Region ' MsgAbortRetryIgnore

#Region " MsgOkCancel "

	Public Shared Function MsgOkCancelTimeout(ByVal Msg As String) As MsgButtonsOkCancelEnum
	Return MsgOkCancelTimeout(Msg,MsgButtonsOkCancelEnum.MsgResponseCancel,String.Empty)
	End Function

	Public Shared Function MsgOkCancelTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsOkCancelEnum) As MsgButtonsOkCancelEnum
	Return MsgOkCancelTimeout(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgOkCancelTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsOkCancelEnum,
	ByVal sTitle As String) As MsgButtonsOkCancelEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.OKCancel,True,MsgButtonsIconEnum.MsgQuestion)
	End Function

#End Region ' MsgOkCancel

#Region " MsgRetryCancel "

	Public Shared Function MsgRetryCancel(ByVal Msg As String) As MsgButtonsRetryCancelEnum
	Return MsgRetryCancel(Msg,MsgButtonsRetryCancelEnum.MsgResponseRetry,String.Empty)
	End Function

	Public Shared Function MsgRetryCancel(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsRetryCancelEnum) As MsgButtonsRetryCancelEnum
	Return MsgRetryCancel(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgRetryCancel(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsRetryCancelEnum,
	ByVal sTitle As String) As MsgButtonsRetryCancelEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.RetryCancel,False,MsgButtonsIconEnum.MsgQuestion)
	End Function

	Public Shared Function MsgRetryCancelTimeout(ByVal Msg As String) As MsgButtonsRetryCancelEnum
	Return MsgRetryCancelTimeout(Msg,MsgButtonsRetryCancelEnum.MsgResponseRetry,String.Empty)
	End Function

	Public Shared Function MsgRetryCancelTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsRetryCancelEnum) As MsgButtonsRetryCancelEnum
	Return MsgRetryCancelTimeout(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgRetryCancelTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsRetryCancelEnum,
	ByVal sTitle As String) As MsgButtonsRetryCancelEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.RetryCancel,True,MsgButtonsIconEnum.MsgQuestion)
	End Function

#End Region ' MsgRetryCancel

#Region " MsgYesNo "

	Public Shared Function MsgYesNo(ByVal Msg As String) As MsgButtonsYesNoEnum
	Return MsgYesNo(Msg,MsgButtonsYesNoEnum.MsgResponseNo,String.Empty)
	End Function

	Public Shared Function MsgYesNo(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoEnum) As MsgButtonsYesNoEnum
	Return MsgYesNo(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgYesNo(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoEnum,
	ByVal sTitle As String) As MsgButtonsYesNoEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.YesNo,False,MsgButtonsIconEnum.MsgQuestion)
	End Function

	Public Shared Function MsgYesNo(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoEnum,
	ByVal sTitle As String,
	ByVal DisplayIcon As MsgButtonsIconEnum,
	ByVal OwnerWindow As IWin32Window) As MsgButtonsYesNoEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.YesNo,False,DisplayIcon,OwnerWindow)

	End Function

#End Region ' MsgYesNo

#Region " MsgYesNoCancel "

	Public Shared Function MsgYesNoCancel(ByVal Msg As String) As MsgButtonsYesNoCancelEnum
	Return MsgYesNoCancel(Msg,MsgButtonsYesNoCancelEnum.MsgResponseCancel,String.Empty)
	End Function

	Public Shared Function MsgYesNoCancel(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoCancelEnum) As MsgButtonsYesNoCancelEnum
	Return MsgYesNoCancel(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgYesNoCancel(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoCancelEnum,
	ByVal sTitle As String) As MsgButtonsYesNoCancelEnum

	Return _
	DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.YesNoCancel,False,MsgButtonsIconEnum.MsgQuestion)

	End Function

	Public Shared Function MsgYesNoCancel(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoCancelEnum,
	ByVal sTitle As String,
	ByVal DisplayIcon As MsgButtonsIconEnum,
	ByVal OwnerWindow As IWin32Window) As MsgButtonsYesNoCancelEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.YesNoCancel,False,DisplayIcon,OwnerWindow)

	End Function

#End Region ' MsgYesNoCancel

#Region " MsgYesNoCancelTimeout "

	Public Shared Function MsgYesNoCancelTimeout(ByVal Msg As String) As MsgButtonsYesNoCancelEnum
	Return MsgYesNoCancelTimeout(Msg,MsgButtonsYesNoCancelEnum.MsgResponseCancel,String.Empty)
	End Function

	Public Shared Function MsgYesNoCancelTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoCancelEnum) As MsgButtonsYesNoCancelEnum
	Return MsgYesNoCancelTimeout(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgYesNoCancelTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoCancelEnum,
	ByVal sTitle As String) As MsgButtonsYesNoCancelEnum

	Return DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.YesNoCancel,True,MsgButtonsIconEnum.MsgQuestion)
	End Function

#End Region ' MsgYesNoCancelTimeout

#Region " MsgYesNoTimeout "

	Public Shared Function MsgYesNoTimeout(ByVal Msg As String) As MsgButtonsYesNoEnum
	Return MsgYesNoTimeout(Msg,MsgButtonsYesNoEnum.MsgResponseNo,String.Empty)
	End Function

	Public Shared Function MsgYesNoTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoEnum) As MsgButtonsYesNoEnum
	Return MsgYesNoTimeout(Msg,DefaultButton,String.Empty)
	End Function

	Public Shared Function MsgYesNoTimeout(ByVal Msg As String,
	ByVal DefaultButton As MsgButtonsYesNoEnum,
	ByVal sTitle As String) As MsgButtonsYesNoEnum

	Return _
	DoMsg(Msg,DefaultButton,sTitle,MessageBoxButtons.YesNo,True,MsgButtonsIconEnum.MsgQuestion)
	End Function

#End Region ' MsgYesNoTimeout

#Region " Dialog owner "

	''' <summary>
	''' Finds the form to own a dialog. Form.ActiveForm is Nothing when the application is not in
	''' the foreground, so this falls back to a visible enabled form holding focus, then to any
	''' visible enabled form. Returns Nothing when no form qualifies.
	''' </summary>
	Public Shared Function DialogOwner() As Form

	Dim oAf As Form

	oAf = Form.ActiveForm

	If oAf Is Nothing Then

		If Application.OpenForms.Count > 0 Then

		oAf =
		Application.OpenForms.Cast(Of Form)().FirstOrDefault(
		Function(Fm) Fm.Visible AndAlso Fm.Enabled AndAlso Fm.ContainsFocus)

		If oAf Is Nothing Then

			oAf =
			Application.OpenForms.Cast(Of Form)().FirstOrDefault(
			Function(Fm) Fm.Visible AndAlso Fm.Enabled)

		End If

		End If

	End If

	If oAf IsNot Nothing Then
		' An MDI child is swapped for its parent so the dialog is modal to the frame window.
		If oAf.IsMdiChild Then oAf = oAf.MdiParent
	End If

	Return oAf

	End Function

#End Region ' Dialog owner

#Region " Show the taskdialog "

	''' <summary>
	''' TDR must be one of the Msg*Enum types. Their values equal the DialogResult and native button
	''' ids, so the id the dialog returns converts straight back into TDR.
	''' </summary>
	Private Shared Function DoMsg(Of TDR As Structure)(ByVal Msg As String,
	ByVal DefaultButton As TDR,
	ByVal sTitle As String,
	ByVal Buttons As MessageBoxButtons,
	ByVal ShowTimeout As Boolean,
	Optional ByVal DisplayIcon As MsgButtonsIconEnum =
	MsgButtonsIconEnum.MsgQuestion,
	Optional ByVal OwnerWindow As IWin32Window = Nothing) As TDR

	Dim DialogTitle As String

	DialogTitle = sTitle
	If String.IsNullOrEmpty(DialogTitle) Then DialogTitle = StringTable.ReadString(12931)

	Dim iDefaultButton As Integer
	Dim aButtons As Integer()
	Dim iDefaultIndex As Integer

	iDefaultButton = Convert.ToInt32(DefaultButton)
	aButtons = TaskDialogButtonsArray(Buttons)
	iDefaultIndex = iDefaultButton
	' A default not present in this button set falls back to the last button. For example, Abort
	' (3) asked for on Retry/Cancel becomes Cancel (2).
	If Array.IndexOf(aButtons, iDefaultIndex) < 0 Then iDefaultIndex = aButtons(aButtons.Length - 1)

	Application.UseWaitCursor = False ' stop the wait cursor from being displayed while the window is shown

	Dim AOwner As IWin32Window
	AOwner = If(OwnerWindow, DialogOwner())
	Dim hOwner As IntPtr
	hOwner = IntPtr.Zero
	If AOwner IsNot Nothing Then
		hOwner = AOwner.Handle
	Else
		hOwner = GetActiveWindow()
	End If

	Dim tdc As TaskDialogConfig
	tdc = New TaskDialogConfig()
	tdc.Size = CType(Marshal.SizeOf(GetType(TaskDialogConfig)), UInt32)
	tdc.ParentWindow = hOwner
	tdc.Flags = TDF_POSITION_RELATIVE_TO_WINDOW
	tdc.WindowTitle = DialogTitle
	tdc.Content = If(Msg, String.Empty)
	tdc.DefaultButton = iDefaultIndex

	Dim oIcon As Icon
	oIcon = Nothing
	Select Case DisplayIcon
		Case MsgButtonsIconEnum.MsgCritical
		oIcon = SystemIcons.Error
		Case MsgButtonsIconEnum.MsgQuestion
		oIcon = SystemIcons.Question
		Case MsgButtonsIconEnum.MsgExclamation
		oIcon = SystemIcons.Warning
		Case MsgButtonsIconEnum.MsgInformation
		oIcon = SystemIcons.Information
		Case Else ' do nothing
	End Select

	' set the icon
	If oIcon IsNot Nothing Then
		tdc.Flags = tdc.Flags Or TDF_USE_HICON_MAIN
		tdc.MainIcon = oIcon.Handle
	End If

	' do we have a cancel button?

	If Array.IndexOf(aButtons,CInt(DialogResult.Cancel)) >= 0 Then _
	tdc.Flags = tdc.Flags Or TDF_ALLOW_DIALOG_CANCELLATION

	' set up all the variables needed to call the object

	Dim oCb As TimeoutCloser
	oCb = Nothing
	Dim oDc As TaskDialogCallback
	oDc = Nothing
	Dim oBh As TaskDialogButtons
	oBh = Nothing

	Try

	Dim iButton, iRadioButton As Integer
	Dim uResult As Integer
	' set up resulting button

	Select Case Buttons

		Case MessageBoxButtons.AbortRetryIgnore
		' There is no common Abort/Ignore button, so custom buttons are built. Their ids are the
		' DialogResult values 3, 4 and 5, and the texts are given in the same order as aButtons.
		oBh = New TaskDialogButtons(aButtons,{StringTable.ReadString(13437),StringTable.ReadString(13460),StringTable.ReadString(13477)})
		tdc.ButtonCount = CType(aButtons.Length, UInt32)
		tdc.Buttons = oBh.ButtonArrayPointer

		Case MessageBoxButtons.OKCancel
		tdc.CommonButtons = TDCBF_OK_BUTTON Or
		TDCBF_CANCEL_BUTTON

		Case MessageBoxButtons.RetryCancel
		tdc.CommonButtons = TDCBF_RETRY_BUTTON Or
		TDCBF_CANCEL_BUTTON

		Case MessageBoxButtons.YesNo
		tdc.CommonButtons = TDCBF_YES_BUTTON Or
		TDCBF_NO_BUTTON

		Case MessageBoxButtons.YesNoCancel
		tdc.CommonButtons = TDCBF_YES_BUTTON Or
		TDCBF_NO_BUTTON Or TDCBF_CANCEL_BUTTON

	End Select

	If ShowTimeout Then
		' ShowTimeout is on
		oCb = New TimeoutCloser(MessageTimeout,iDefaultIndex)

		oDc = New TaskDialogCallback(AddressOf oCb.HandleDialogNotification)
		tdc.Flags = tdc.Flags Or TDF_CALLBACK_TIMER
		tdc.Callback = oDc
	End If

	uResult =
	TaskDialogIndirect(tdc, iButton, iRadioButton, Nothing) ' bring up window, wait here until it is closed
	If uResult < 0 Then Marshal.ThrowExceptionForHR(uResult)

	If oCb IsNot Nothing Then
		' On timeout, DefaultButton is returned exactly as the caller gave it, without reading
		' iButton.
		If oCb.IsTimedOut Then
		Return DefaultButton
		End If
	End If

	' Guards against an id that TDR does not define, such as 0 when no button id was written.
	If Not [Enum].IsDefined(GetType(TDR),iButton) Then Return DefaultButton

	Return CType(System.Enum.ToObject(GetType(TDR),iButton),TDR)

	Finally
	GC.KeepAlive(oDc) ' make sure that oDc doesn't go away too soon
	GC.KeepAlive(oCb)
	GC.KeepAlive(AOwner) ' make sure that AOwner doesn't go away too soon
	GC.KeepAlive(oIcon)
	' Freed only here, because native code reads the button labels for as long as the dialog is
	' open.
	If oBh IsNot Nothing Then oBh.Dispose()
	End Try

	End Function

#End Region ' Show the taskdialog

#Region " TaskDialogButtonsArray "

	Private Shared Function TaskDialogButtonsArray(ByVal Buttons As MessageBoxButtons) As Integer()

	Select Case Buttons

		Case MessageBoxButtons.AbortRetryIgnore
		' Order matters: the last entry is the fallback default in DoMsg.
		Return New Integer() {DialogResult.Abort,DialogResult.Retry,DialogResult.Ignore}

		Case MessageBoxButtons.OKCancel
		Return New Integer() {DialogResult.OK,DialogResult.Cancel}

		Case MessageBoxButtons.RetryCancel
		Return New Integer() {DialogResult.Retry,DialogResult.Cancel}

		Case MessageBoxButtons.YesNo
		Return New Integer() {DialogResult.Yes,DialogResult.No}

		Case MessageBoxButtons.YesNoCancel
		Return New Integer() {DialogResult.Yes,DialogResult.No,DialogResult.Cancel}

		Case Else
		' OK alone and any other set are not handled here. An OK-only dialog goes through MsgOk
		' instead.
		Throw New ArgumentOutOfRangeException(StringTable.ReadString(13492))

	End Select

	End Function

#End Region ' TaskDialogButtonsArray

#Region " TimeoutCloser "

	''' <summary>
	''' Timer callback that presses one button once the elapsed time reaches the limit.
	''' </summary>
	Private NotInheritable Class TimeoutCloser

		Private ReadOnly _timeoutMs As ULong
		Private ReadOnly _buttonId As Integer
		Private _timedOut As Boolean

		Public Sub New(ByVal timeout As Integer, ByVal buttonId As Integer)
			' Applies the 1000 ms floor again for callers that pass a raw value.
			_timeoutMs = CULng(Math.Max(1000, timeout))
			_buttonId = buttonId
		End Sub

		Public ReadOnly Property IsTimedOut As Boolean
			Get
				Return _timedOut
			End Get
		End Property

		Public Function HandleDialogNotification(ByVal hwnd As IntPtr,
		ByVal notification As UInteger,
		ByVal wParam As UIntPtr,
		ByVal lParam As IntPtr,
		ByVal referenceData As IntPtr) As Integer
			' _timedOut makes sure the click is sent only once, even if more timer notifications
			' arrive before the dialog closes.
			If notification = TDN_TIMER AndAlso Not _timedOut Then
				' wParam holds the milliseconds since the dialog opened. The click happens on the
				' first tick at or past the limit, so closing can lag by up to one tick.
				If wParam.ToUInt64() >= _timeoutMs Then
					_timedOut = True
					SendMessage(hwnd, TDM_CLICK_BUTTON, New IntPtr(_buttonId), IntPtr.Zero)
				End If
			End If
			' Returning 0 leaves the tick count running. Returning S_FALSE would reset it to zero.
			Return 0
		End Function

	End Class

#End Region ' TimeoutCloser

#Region " TaskDialogButtons "

	''' <summary>
	''' Unmanaged array of TASKDIALOG_BUTTON entries plus their label strings. It must stay alive
	''' until TaskDialogIndirect returns.
	''' </summary>
	Private NotInheritable Class TaskDialogButtons
		Implements IDisposable

		Private _buffer As IntPtr
		Private ReadOnly _texts As IntPtr()

		Public Sub New(ByVal ids As Integer(), ByVal texts As String())
			' The upper bound is Length - 1, so there is one slot per id. texts must have at least
			' as many entries as ids.
			_texts = New IntPtr(ids.Length - 1) {}
			Try
				' Each entry is a 4-byte id followed directly by the text pointer, with no
				' padding. For example, on 64-bit that is 12 bytes per entry, so three buttons
				' take 36 bytes.
				Dim entrySize As Integer = 4 + IntPtr.Size
				_buffer = Marshal.AllocHGlobal(entrySize * ids.Length)
				For i As Integer = 0 To ids.Length - 1
					_texts(i) = Marshal.StringToHGlobalUni(texts(i))
					Dim entry As IntPtr = IntPtr.Add(_buffer, i * entrySize)
					Marshal.WriteInt32(entry, ids(i))
					Marshal.WriteIntPtr(entry, 4, _texts(i))
				Next
			Catch ex As Exception
				' Frees whatever was allocated so far. Slots not yet filled are still zero and are
				' skipped.
				Dispose()
				Throw
			End Try
		End Sub

		Public ReadOnly Property ButtonArrayPointer As IntPtr
			Get
				Return _buffer
			End Get
		End Property

		Public Sub Dispose() Implements IDisposable.Dispose
			For i As Integer = 0 To _texts.Length - 1
				If _texts(i) <> IntPtr.Zero Then
					Marshal.FreeHGlobal(_texts(i))
					_texts(i) = IntPtr.Zero
				End If
			Next
			' Zeroing each freed pointer makes a second Dispose do nothing.
			If _buffer <> IntPtr.Zero Then
				Marshal.FreeHGlobal(_buffer)
				_buffer = IntPtr.Zero
			End If
		End Sub

	End Class

#End Region ' TaskDialogButtons

#Region " Enums "

	''' <summary>
	''' These values equal the native IDABORT, IDRETRY and IDIGNORE.
	''' </summary>
	Public Enum MsgButtonsAbortRetryIgnoreEnum As Integer
		MsgResponseAbort = 3
		MsgResponseRetry = 4
		MsgResponseIgnore = 5
	End Enum

	''' <summary>
	''' These values only select one of four system icons.
	''' </summary>
	Public Enum MsgButtonsIconEnum As Integer
		MsgCritical = 16
		MsgQuestion = 32
		MsgExclamation = 48
		MsgInformation = 64
	End Enum

	Public Enum MsgButtonsOkCancelEnum As Integer
		MsgResponseOk = 1
		MsgResponseCancel = 2
	End Enum

	Public Enum MsgButtonsRetryCancelEnum As Integer
		MsgResponseCancel = 2
		MsgResponseRetry = 4
	End Enum

	Public Enum MsgButtonsYesNoCancelEnum As Integer
		MsgResponseCancel = 2
		MsgResponseYes = 6
		MsgResponseNo = 7
	End Enum

	Public Enum MsgButtonsYesNoEnum As Integer
		MsgResponseYes = 6
		MsgResponseNo = 7
	End Enum

#End Region ' Enums

#Region " Native types "

	''' <summary>
	''' Must match the native TaskDialogCallbackProc signature and StdCall convention.
	''' </summary>
	<UnmanagedFunctionPointer(CallingConvention.StdCall)>
	Private Delegate Function TaskDialogCallback(ByVal hwnd As IntPtr,
	ByVal notification As UInteger,
	ByVal wParam As UIntPtr,
	ByVal lParam As IntPtr,
	ByVal referenceData As IntPtr) As Integer

	''' <summary>
	''' Field order and the 1-byte packing must match the native TASKDIALOGCONFIG exactly, since it
	''' is passed by reference as raw memory.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Unicode)>
	Private Structure TaskDialogConfig
		Public Size As UInteger
		Public ParentWindow As IntPtr
		Public Instance As IntPtr
		Public Flags As UInteger
		Public CommonButtons As UInteger
		<MarshalAs(UnmanagedType.LPWStr)>
		Public WindowTitle As String
		Public MainIcon As IntPtr
		<MarshalAs(UnmanagedType.LPWStr)>
		Public MainInstruction As String
		<MarshalAs(UnmanagedType.LPWStr)>
		Public Content As String
		Public ButtonCount As UInteger
		Public Buttons As IntPtr
		Public DefaultButton As Integer
		Public RadioButtonCount As UInteger
		Public RadioButtons As IntPtr
		Public DefaultRadioButton As Integer
		<MarshalAs(UnmanagedType.LPWStr)>
		Public VerificationText As String
		<MarshalAs(UnmanagedType.LPWStr)>
		Public ExpandedInformation As String
		<MarshalAs(UnmanagedType.LPWStr)>
		Public ExpandedControlText As String
		<MarshalAs(UnmanagedType.LPWStr)>
		Public CollapsedControlText As String
		Public FooterIcon As IntPtr
		<MarshalAs(UnmanagedType.LPWStr)>
		Public Footer As String
		<MarshalAs(UnmanagedType.FunctionPtr)>
		Public Callback As TaskDialogCallback
		Public CallbackData As IntPtr
		Public Width As UInteger
	End Structure

#End Region ' Native types

End Class

End Namespace
