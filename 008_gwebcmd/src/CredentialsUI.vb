' Shows the Windows credential dialog from credui for a generic credential target and hands the
' entered user name and password back through ByRef arguments. PromptForPassword fills a
' CREDUI_INFO with its size and parent window before the call and passes fixed 200-character
' buffers. It then maps the native return code to a MsgBoxResult: Yes with the updated strings,
' Cancel when the user cancels, and No for any other code.
Imports System.Text
Imports System.Runtime.InteropServices

Public NotInheritable Class CredentialsUI

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The user and password arguments are assigned only in the NO_ERROR branch, so on Cancel or No
    ''' the caller keeps the values it passed in.
    ''' </summary>
    Public Shared Function PromptForPassword(ByVal targetName As String, ByRef user As String, ByRef password As String) As MsgBoxResult
        Dim flags As CREDUI_FLAGS
        Dim uiinfo As CREDUI_INFO
        Dim userId As New StringBuilder(user)
        Dim pwd As New StringBuilder(password)

        ' Setting Length to 200 truncates longer input and pads shorter input with null
        ' characters. This gives the native call writable buffers that match the 200 passed as the
        ' maximum sizes.
        userId.Length = 200
        pwd.Length = 200

        uiinfo = New CREDUI_INFO()
        ' cbSize must hold the marshaled size of the structure before the call.
        uiinfo.cbSize = Marshal.SizeOf(uiinfo)
        uiinfo.hwndParent = FindParentFormHandle()
        Dim save As Boolean = False
        ' flags starts at zero, so the result is ALWAYS_SHOW_UI plus GENERIC_CREDENTIALS, 128 +
        ' 262144 = 262272; the save check box flag is not set.
        flags = CREDUI_FLAGS.ALWAYS_SHOW_UI Or flags Or CREDUI_FLAGS.GENERIC_CREDENTIALS
        Dim ret As CredUIReturnCodes = NativeMethods.CredUIPromptForCredentials(uiinfo, targetName, IntPtr.Zero, 0, userId, 200, pwd,
            200, save, flags)

        If ret = CredUIReturnCodes.NO_ERROR Then
            user = userId.ToString()
            password = pwd.ToString()
            Return MsgBoxResult.Yes
        ElseIf ret = CredUIReturnCodes.ERROR_CANCELLED Then
            Return MsgBoxResult.Cancel
        Else
            Return MsgBoxResult.No
        End If
    End Function

    ''' <summary>
    ''' When no form is active, it uses the first entry of Application.OpenForms. With no open form
    ''' it returns a zero handle, and the dialog has no owner.
    ''' </summary>
    Private Shared Function FindParentFormHandle() As IntPtr
        If Form.ActiveForm IsNot Nothing Then
            Return Form.ActiveForm.Handle
        Else
            For Each frm As Form In Application.OpenForms()
                Return frm.Handle
            Next
            Return Nothing
        End If
    End Function


    Private NotInheritable Class NativeMethods

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The Unicode charset matches the LPWStr fields of CREDUI_INFO and the StringBuilder
        ''' buffers; pfSave marshals as a four-byte Win32 BOOL.
        ''' </summary>
        <DllImport("credui", CharSet:=CharSet.Unicode)>
        Friend Shared Function CredUIPromptForCredentials(ByRef creditUR As CREDUI_INFO, targetName As String, reserved1 As IntPtr, iError As Integer, userName As StringBuilder, maxUserName As Integer, password As StringBuilder, maxPassword As Integer, <MarshalAs(UnmanagedType.Bool)> ByRef pfSave As Boolean, flags As CREDUI_FLAGS) As CredUIReturnCodes
        End Function
    End Class

    ''' <summary>
    ''' Sequential layout keeps the declared field order, which the native structure expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure CREDUI_INFO

        Friend cbSize As Integer
        Friend hwndParent As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)>
        Friend pszMessageText As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Friend pszCaptionText As String
        Friend hbmBanner As IntPtr
    End Structure

    <Flags()>
    Friend Enum CREDUI_FLAGS
        INCORRECT_PASSWORD = 1
        DO_NOT_PERSIST = 2
        REQUEST_ADMINISTRATOR = 4
        EXCLUDE_CERTIFICATES = 8
        REQUIRE_CERTIFICATE = 16
        SHOW_SAVE_CHECK_BOX = 64
        ALWAYS_SHOW_UI = 128
        REQUIRE_SMARTCARD = 256
        PASSWORD_ONLY_OK = 512
        VALIDATE_USERNAME = 1024
        COMPLETE_USERNAME = 2048
        PERSIST = 4096
        SERVER_CREDENTIAL = 16384
        EXPECT_CONFIRMATION = 131072
        GENERIC_CREDENTIALS = 262144
        USERNAME_TARGET_CREDENTIALS = 524288
        KEEP_USERNAME = 1048576
    End Enum

    ''' <summary>
    ''' Values are Win32 error codes that the prompt can return.
    ''' </summary>
    Friend Enum CredUIReturnCodes
        NO_ERROR = 0
        ERROR_CANCELLED = 1223
        ERROR_NO_SUCH_LOGON_SESSION = 1312
        ERROR_NOT_FOUND = 1168
        ERROR_INVALID_ACCOUNT_NAME = 1315
        ERROR_INSUFFICIENT_BUFFER = 122
        ERROR_INVALID_PARAMETER = 87
        ERROR_INVALID_FLAGS = 1004
    End Enum
End Class
