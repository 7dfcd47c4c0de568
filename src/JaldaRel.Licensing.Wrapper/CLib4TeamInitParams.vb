''' <summary>
''' Describes a block of settings meant for unmanaged code. The Sequential StructLayout lays the
''' fields out in declaration order, so the native side reads each one at a fixed offset.
''' Reordering, inserting, removing or retyping any field moves every field after it and breaks that
''' agreement. Integer and enum fields take 4 bytes each, callbacks and handles are pointer-sized
''' IntPtr values, and text fields are marshaled as BSTRs.
''' </summary>
<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure CLib4TeamInitParams
    ''' <summary>
    ''' As the first member this sits at offset 0 of the native block, and like every Integer field
    ''' here it is 4 bytes wide.
    ''' </summary>
    Public nSize As Integer
    ''' <summary>
    ''' Marshals as the Integer underlying eLicMode, so the native side sees licmAuto as 0, licmComp
    ''' as 1 and licmUser as 2.
    ''' </summary>
    Public eLicMode As eLicMode
    Public polApp As Object
    Public nTrialPeriod As Integer
    ''' <summary>
    ''' Callback slots are raw pointers, 4 bytes in a 32-bit process and 8 in a 64-bit one, which
    ''' shifts the offset of every later field; a zero IntPtr reaches native code as null.
    ''' </summary>
    Public pfuncQuickStart As System.IntPtr
    Public pfuncOnLogInit As System.IntPtr
    Public pfuncOnReport As System.IntPtr
    ''' <summary>
    ''' With no MarshalAs attribute, a Boolean field in this struct marshals as a 4-byte Win32 BOOL
    ''' holding 0 or 1, not as a 1-byte value.
    ''' </summary>
    Public bQuet As Boolean
    Public pfuncActivationSuccessful As System.IntPtr
    Public nProtocolVersion As Integer
    Public pCustIDString As System.IntPtr
    Public bCheckDomain As Boolean
    Public strAddinPath As System.IntPtr
    Public bDisableWelcomeScr As Boolean
    Public pWelcomeScrSize As System.IntPtr
    Public pfuncLanguage As System.IntPtr
    Public pfuncOnSetLanguage As System.IntPtr
    Public pfuncVBOnReport As System.IntPtr

    ''' <summary>
    ''' Each string tagged BStr is copied into a newly allocated BSTR when the struct is marshaled,
    ''' and a string left as Nothing is passed as a null pointer.
    ''' </summary>
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strLanguage As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strCompanyName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strProductName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strInternalName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strProductVersion As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strFileDescription As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strComments As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strLegalCopyright As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strProductURL As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strCompanyShortName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strProductShortName As String
    ''' <summary>
    ''' These Integer fields sit between BSTR pointers, so each one's offset depends on pointer size
    ''' as well.
    ''' </summary>
    Public lMin_Activated As Integer
    Public lMax_Activated As Integer
    Public lDaysAfterReset As Integer
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strActivationSuccMsg As String
    Public lMin_Trial As Integer
    Public lMax_Trial As Integer

    ''' <summary>
    ''' Handles are pointer-sized like the callback slots, so they take 8 bytes each in a 64-bit
    ''' process.
    ''' </summary>
    Public hLogoAbout As IntPtr
    Public hLogo As IntPtr
    Public hMainIcon As IntPtr

    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strUserName As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strUserEmail As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strErrorLog As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strAppPath As String
    Public bDoNotEncryptUserID As Boolean
    Public nCreateInfoMail As Integer
    Public nCreateTrialOverMail As Integer
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strCustIDString As String
    Public nCreateFreeModeEmail As Integer
    Public nWorkingMode As Integer
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strExpCaption As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strExpHeader As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strExpBody As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strLimitsCaption As String
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)>
    Public strLimitsBody As String
    Public pfuncOnActivation As System.IntPtr
    Public pfuncOnDialogEvent As System.IntPtr
    Public pfuncOnTrialNotify As System.IntPtr
    Public nCreateFreeReminderMail As Integer
    ''' <summary>
    ''' Int32 is the same type as Integer, so these two fields add 4 bytes each at the very end of
    ''' the layout.
    ''' </summary>
    Public welcomeContentWidth As Int32
    Public welcomeContentHeight As Int32
End Structure
