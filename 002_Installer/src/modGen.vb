''' <summary>
''' Holds the module-level state and Windows TaskDialog interop that the installer uses. g_szAppData
''' passes the data folder path to the uninstall handler, and USER_REG names the per-user registry
''' key. ShowTaskDialog maps the VISTA_BUTTONS and VISTA_ICONS enums to the native button flags and
''' icon identifiers, calls the comctl32 TaskDialog function, and maps the pressed button's ID back
''' into VISTA_DIALOG_RESPONSE. The structures, TDF flags, TDN codes and callback delegate describe
''' the native layouts used with TaskDialogIndirect.
''' </summary>
Module modGen

    ''' <summary>
    ''' Set during uninstall from the registry AppData value, or built from the szap parameter when
    ''' that value is empty.
    ''' </summary>
    Friend g_szAppData As String
    ''' <summary>
    ''' The last 14 characters, "\DM Thumbs\2.3", are cut off at uninstall to reach the Tortetro
    ''' key; changing this path means changing that count.
    ''' </summary>
    Friend Const USER_REG As String = "Software\Tortetro\DM Thumbs\2.3"

    ''' <summary>
    ''' Sequential layout with Unicode strings keeps the fields in the order and character width
    ''' that TaskDialogIndirect expects, so fields must not be reordered.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> Public Structure _TASKDIALOGCONFIG
        Dim cbSize As UInt32
        Dim hwndParent As IntPtr
        Dim hInstance As IntPtr
        Dim dwFlags As Integer
        Dim dwCommonButtons As Integer
        Dim pszWindowTitle As String
        Dim hMainIcon As UInt32
        Dim pszMainInstruction As String
        Dim pszContent As String
        Dim cButtons As UInt32
        Dim pButtons As IntPtr
        Dim nDefaultButton As Integer
        Dim cRadioButtons As UInt32
        Dim pRadioButtons As IntPtr
        Dim nDefaultRadioButton As Integer
        Dim pszVerificationText As String
        Dim pszExpandedInformation As String
        Dim pszExpandedControlText As String
        Dim pszCollapsedControlText As String
        Dim hFooterIcon As IntPtr
        Dim pszFooter As String
        Dim pfCallback As TaskDialogCallback
        Dim lpCallbackData As Long
        Dim cxWidth As UInt32
    End Structure

    ''' <summary>
    ''' Pairs a custom button's result ID with a pointer to its text for the pButtons array of the
    ''' config structure.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> Public Structure TASKDIALOG_BUTTON
        Dim nButtonID As Integer
        Dim pszButtonText As IntPtr
    End Structure
    ''' <summary>
    ''' Stock icon identifiers passed as TaskDialog's pszIcon argument in place of a resource
    ''' string.
    ''' </summary>
    Friend Const TD_WARNING_ICON As UInteger = &HFFFFUI
    Friend Const TD_ERROR_ICON As UInteger = &HFFFEUI
    Friend Const TD_INFORMATION_ICON As UInteger = &HFFFDUI
    Friend Const TD_SHIELD_ICON As UInteger = &HFFFCUI
    ''' <summary>
    ''' Common-button bit flags that are Or-ed into dwCommonButtons.
    ''' </summary>
    Private Const TDCBF_OK_BUTTON As Integer = &H1
    Private Const TDCBF_YES_BUTTON As Integer = &H2
    Private Const TDCBF_NO_BUTTON As Integer = &H4
    Private Const TDCBF_CANCEL_BUTTON As Integer = &H8
    Private Const TDCBF_RETRY_BUTTON As Integer = &H10
    Private Const TDCBF_CLOSE_BUTTON As Integer = &H20
    ''' <summary>
    ''' Button IDs that TaskDialog writes to pnButton; they differ from the VISTA_DIALOG_RESPONSE
    ''' values, so results are mapped one by one.
    ''' </summary>
    Private Const IDOK As Integer = 1
    Private Const IDCANCEL As Integer = 2
    Private Const IDRETRY As Integer = 4
    Private Const IDYES As Integer = 6
    Private Const IDNO As Integer = 7
    Private Const IDCLOSE As Integer = 8
    ''' <summary>
    ''' Option bits for the dwFlags field of _TASKDIALOGCONFIG.
    ''' </summary>
    Private Const TDF_ENABLE_HYPERLINKS As Integer = &H1
    Private Const TDF_USE_HICON_MAIN As Integer = &H2
    Private Const TDF_USE_HICON_FOOTER As Integer = &H4
    Private Const TDF_ALLOW_DIALOG_CANCELLATION As Integer = &H8
    Private Const TDF_USE_COMMAND_LINKS As Integer = &H10
    Private Const TDF_USE_COMMAND_LINKS_NO_ICON As Integer = &H20
    Private Const TDF_EXPAND_FOOTER_AREA As Integer = &H40
    Private Const TDF_EXPANDED_BY_DEFAULT As Integer = &H80
    Private Const TDF_VERIFICATION_FLAG_CHECKED As Integer = &H100
    Private Const TDF_SHOW_PROGRESS_BAR As Integer = &H200
    Private Const TDF_SHOW_MARQUEE_PROGRESS_BAR As Integer = &H400
    Private Const TDF_CALLBACK_TIMER As Integer = &H800
    Private Const TDF_POSITION_RELATIVE_TO_WINDOW As Integer = &H1000
    Private Const TDF_RTL_LAYOUT As Integer = &H2000
    Private Const TDF_NO_DEFAULT_RADIO_BUTTON As Integer = &H4000
    Private Const TDF_CAN_BE_MINIMIZED As Integer = &H8000
    ''' <summary>
    ''' Notification codes delivered to TaskDialogCallback as uNotification.
    ''' </summary>
    Private Const TDN_CREATED As Integer = 0
    Private Const TDN_NAVIGATED As Integer = 1
    Private Const TDN_BUTTON_CLICKED As Integer = 2
    Private Const TDN_HYPERLINK_CLICKED As Integer = 3
    Private Const TDN_TIMER As Integer = 4
    Private Const TDN_DESTROYED As Integer = 5
    Private Const TDN_RADIO_BUTTON_CLICKED As Integer = 6
    Private Const TDN_DIALOG_CONSTRUCTED As Integer = 7
    Private Const TDN_VERIFICATION_CLICKED As Integer = 8
    Private Const TDN_HELP As Integer = 9
    Private Const TDN_EXPANDO_BUTTON_CLICKED As Integer = 10
    ''' <summary>
    ''' Matches the native task dialog callback signature for use in the pfCallback field.
    ''' </summary>
    Public Delegate Function TaskDialogCallback(ByVal hWnd As IntPtr, ByVal uNotification As UInteger, ByVal wParam As Integer, ByVal lparam As Integer, _
                                         ByVal dwRefData As IntPtr) As IntPtr

    ''' <summary>
    ''' Declare Unicode binds to the wide-character entry point; a zero return is success, and the
    ''' chosen button ID arrives in pnButton.
    ''' </summary>
    Private Declare Unicode Function TaskDialog Lib "comctl32.dll" (ByVal hWndParent As IntPtr, ByVal hInstance As Integer, ByVal pszWindowTitle As String, _
                                                                 ByVal pszMainInstruction As String, ByVal pszContent As String, ByVal dwCommonButtons As Integer, _
                                                                 ByVal pszIcon As UInt32, ByRef pnButton As Integer) As Integer


    ''' <summary>
    ''' Takes the full configuration structure by reference and returns the chosen button, radio
    ''' button and verification checkbox state.
    ''' </summary>
    Private Declare Unicode Function TaskDialogIndirect Lib "comctl32.dll" (ByRef pTaskConfig As _TASKDIALOGCONFIG, _
                                                           ByRef pnButton As Integer, ByRef pnRadioButton As Integer, ByRef fVerifyChecked As Boolean) As Integer

    Friend Enum VISTA_ICONS
        NO_ICON = 0
        OWN_ICON = 1
        WARNING_ICON = 2
        ERROR_ICON = 3
        INFORMATION_ICON = 4
        SHIELD_ICON = 5
    End Enum

    Friend Enum VISTA_DIALOG_RESPONSE
        OK_BUTTON = 0
        CANCEL_BUTTON = 1
        RETRY_BUTTON = 2
        YES_BUTTON = 3
        NO_BUTTON = 4
        CLOSE_BUTTON = 5
        BUTTON_ERROR = 6
    End Enum

    ''' <summary>
    ''' Each value equals the TDCBF flag of the same button, so callers combine them as bits, for
    ''' example YES_BUTTON + NO_BUTTON = 6.
    ''' </summary>
    Friend Enum VISTA_BUTTONS
        OK_BUTTON = 1 '0001b
        YES_BUTTON = 2 '0010b
        NO_BUTTON = 4 '0100b
        CANCEL_BUTTON = 8 '1000b
        RETRY_BUTTON = 16
        CLOSE_BUTTON = 32
    End Enum

    Friend Function ShowTaskDialog(ByVal hWndParent As IntPtr, _
                                  ByVal szTitle As String, _
                                  ByVal szHeading As String, _
                                  ByVal szText As String, _
                                  ByVal iButtons As VISTA_BUTTONS, _
                                  ByVal iIcon As VISTA_ICONS) As VISTA_DIALOG_RESPONSE

        ' On an OS version string not starting with "6", it returns BUTTON_ERROR without showing
        ' anything, so callers must handle that result.
        If My.Computer.Info.OSVersion.Substring(0, 1) <> "6" Then
            Return VISTA_DIALOG_RESPONSE.BUTTON_ERROR
        End If
        Dim vOut As Integer
        Dim hr As Integer
        Dim iconval As UInt32
        ' Any iIcon value not matched below leaves iconval at 0, so no icon is shown.
        If iIcon = VISTA_ICONS.NO_ICON Then
            iconval = 0
        ElseIf iIcon = VISTA_ICONS.ERROR_ICON Then
            iconval = TD_ERROR_ICON
        ElseIf iIcon = VISTA_ICONS.INFORMATION_ICON Then
            iconval = TD_INFORMATION_ICON
        ElseIf iIcon = VISTA_ICONS.SHIELD_ICON Then
            iconval = TD_SHIELD_ICON
        ElseIf iIcon = VISTA_ICONS.WARNING_ICON Then
            iconval = TD_WARNING_ICON
        ElseIf iIcon = VISTA_ICONS.OWN_ICON Then
            ' The resource handle is converted to Integer and then UInt32 to fit the pszIcon
            ' parameter.
            iconval = CUInt(CInt(My.Resources.cube64h.Handle))
        End If

        Dim buttonValue As Integer = 0

        ' Each requested button is mapped to its native flag: YES_BUTTON + NO_BUTTON (6) gives 2
        ' Or 4 = 6.
        If (iButtons And VISTA_BUTTONS.CANCEL_BUTTON) > 0 Then buttonValue = buttonValue Or TDCBF_CANCEL_BUTTON
        If (iButtons And VISTA_BUTTONS.CLOSE_BUTTON) > 0 Then buttonValue = buttonValue Or TDCBF_CLOSE_BUTTON
        If (iButtons And VISTA_BUTTONS.NO_BUTTON) > 0 Then buttonValue = buttonValue Or TDCBF_NO_BUTTON
        If (iButtons And VISTA_BUTTONS.OK_BUTTON) > 0 Then buttonValue = buttonValue Or TDCBF_OK_BUTTON
        If (iButtons And VISTA_BUTTONS.RETRY_BUTTON) > 0 Then buttonValue = buttonValue Or TDCBF_RETRY_BUTTON
        If (iButtons And VISTA_BUTTONS.YES_BUTTON) > 0 Then buttonValue = buttonValue Or TDCBF_YES_BUTTON

        ' A zero parent handle shows an unowned dialog, and hInstance 0 means no resource module
        ' is used.
        hr = TaskDialog(hWndParent, 0, szTitle, szHeading, szText, buttonValue, iconval, vOut)

        If hr = 0 Then

            ' The native ID is translated, so clicking Yes returns IDYES (6), which becomes
            ' YES_BUTTON (3); an unknown ID or a failed call gives BUTTON_ERROR.
            If vOut = IDOK Then Return VISTA_DIALOG_RESPONSE.OK_BUTTON
            If vOut = IDCANCEL Then Return VISTA_DIALOG_RESPONSE.CANCEL_BUTTON
            If vOut = IDCLOSE Then Return VISTA_DIALOG_RESPONSE.CLOSE_BUTTON
            If vOut = IDYES Then Return VISTA_DIALOG_RESPONSE.YES_BUTTON
            If vOut = IDNO Then Return VISTA_DIALOG_RESPONSE.NO_BUTTON
            If vOut = IDRETRY Then Return VISTA_DIALOG_RESPONSE.RETRY_BUTTON

            Return VISTA_DIALOG_RESPONSE.BUTTON_ERROR
        Else
            Return VISTA_DIALOG_RESPONSE.BUTTON_ERROR
        End If

    End Function
End Module
