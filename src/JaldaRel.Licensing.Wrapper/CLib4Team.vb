' Wraps the native Lib4Team.dll licensing API as a COM-visible .NET class, so that both .NET code
' and COM hosts can start, query and change a licence through one object. Callers first fill a
' CLib4TeamInitParams with InitParams, then pass it to one of the InitNET overloads. That call
' fixes m_hModule, the handle which every later wrapper forwards as its first or last native
' argument. Most methods are one-line pass-throughs that return the native Integer status
' unchanged. A few build strings from native buffers, and three choose between a handle-less
' export and a handle-taking export based on whether m_hModule is zero.
Imports System.Runtime.InteropServices
Imports System.Text

<ComVisible(True)> _
Public Class CLib4Team
    ''' <summary>
    ''' Declare statements without an Ansi or Unicode modifier use Ansi marshalling, so every String
    ''' parameter below reaches the DLL as a narrow, null-terminated string.
    ''' </summary>
    Private Declare Function Lib4TeamActivate Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamAddAboutMenu Lib "Lib4Team.dll" (ByVal hModule As IntPtr, <MarshalAs(UnmanagedType.IDispatch)> ByVal objExplorer As Object) As Integer
    Private Declare Function Lib4TeamCreateLog Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal bErr As Boolean, ByVal strFileName As String, ByVal strComponentName As String, ByVal strComponentVer As String, ByVal eLogLevel As eLogLevel) As Integer
    Private Declare Function Lib4TeamGetX Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByRef Value As Byte, ByVal Idx As Byte) As Integer
    Private Declare Function Lib4TeamInitComplete Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamInitNET Lib "Lib4Team.dll" (ByRef pParams As CLib4TeamInitParams) As Integer
    Private Declare Function Lib4TeamInitNET2 Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByRef pParams As CLib4TeamInitParams) As Integer

    Private Declare Function Lib4TeamLogMsg Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal strText As String, ByVal nErrNo As Integer, ByVal strPoint As String, ByVal eType As ELogType, ByVal eLevel As eLogLevel) As Integer
    Private Declare Function Lib4TeamLogMsgEx Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal strText As String, ByVal nErrNo As Integer, ByVal strPoint As String, ByVal eType As ELogType, ByVal eLevel As eLogLevel, ByVal nIndex As Integer) As Integer
    Private Declare Function Lib4TeamReportProblem Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamSetX Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal Value As Byte, ByVal Idx As Byte) As Integer
    Private Declare Function Lib4TeamShowAbout Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamShowContextHelp Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal strContextID As String) As Integer
    Private Declare Function Lib4TeamShowTrialOver Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamShowWelcomeScreen Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal bIgnoreDontShow As Boolean, ByVal bEnableAboutButton As Boolean) As Integer
    ''' <summary>
    ''' Unlike the other imports, this one takes the module handle as the last argument, after the
    ''' order and product IDs and the structure that the native side fills in.
    ''' </summary>
    Private Declare Function Lib4TeamRetrieveLicense Lib "Lib4Team.dll" (ByVal OrderID As String, ByVal ProductID As String, ByRef license As LICENSESTRUCT, ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamSetLanguage Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamVBReportProblem Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamAutoActivate Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal strCode As String) As Integer

    Private Declare Function Lib4TeamRestNET Lib "Lib4Team.dll" () As Integer
    Private Declare Function Lib4TeamRestNET2 Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer

    Private Declare Function Lib4TeamBuyOnline Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamSupport Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer
    Private Declare Function Lib4TeamCheckForUpdates Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer

    Private Declare Function Lib4TeamGetInstallID Lib "Lib4Team.dll" (ByVal hModule As IntPtr, <Out(), MarshalAs(UnmanagedType.LPStr)> ByVal InstallID As StringBuilder, ByVal length As Integer) As Integer

    Private Declare Function Lib4TeamShowLimits Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal hOwner As Integer, ByVal strLimitsCaption As String, ByVal strLimitsBody As String) As Integer

    Private Declare Function Lib4TeamShowCustomHTML Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer

    Private Declare Function Lib4TeamRestFree Lib "Lib4Team.dll" () As Integer
    Private Declare Function Lib4TeamRestFree2 Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer

    Private Declare Function Lib4TeamGetWorkingMode Lib "Lib4Team.dll" () As Integer
    Private Declare Function Lib4TeamGetWorkingMode2 Lib "Lib4Team.dll" (ByVal hModule As IntPtr) As Integer

    Private Declare Function Lib4TeamGetActivationURL Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal OrderID As String, <Out(), MarshalAs(UnmanagedType.LPStr)> ByVal URL As StringBuilder, ByVal Length As Integer) As Integer


    Private Declare Function Lib4TeamActivateWithRSP Lib "Lib4Team.dll" (ByVal hModule As IntPtr, ByVal Response As String) As Integer

    Private Declare Function Lib4TeamDeactivate Lib "Lib4Team.dll" (ByVal hModule As Integer, ByVal DeactivationMode As DeactivationMode) As Integer

    Private Declare Function Lib4TeamGetInstallDate Lib "Lib4Team.dll" (ByVal hModule As Integer, <Out()> ByRef installDate As Double) As Integer
    ''' <summary>
    ''' Zero until one of the InitNET overloads runs, and zero again after the handle-less InitNET.
    ''' Every wrapper passes it to the DLL unchanged, and GetRest, GetWorkingMode and
    ''' GetFreeRestDays use its zero value to pick the handle-less export.
    ''' </summary>
    Protected m_hModule As IntPtr

    Public Function GetActivationURL(ByVal OrderID As String) As String
        ' Capacity 255 is passed as the buffer length so the DLL knows how many characters it may
        ' write. The native status is ignored, so the caller gets whatever the buffer holds,
        ' possibly an empty string.
        Dim URL As New StringBuilder(255)
        Lib4TeamGetActivationURL(m_hModule, OrderID, URL, URL.Capacity)
        GetActivationURL = URL.ToString()
    End Function

    Public Function GetInstallID() As String

        Dim InstallID As StringBuilder = New StringBuilder(64) ' extra byte for NULL-terminator
        ' Only a zero native status counts as success. Any other status yields an empty string, so
        ' callers cannot tell a failed call from an empty ID.
        If Lib4TeamGetInstallID(m_hModule, InstallID, InstallID.Capacity) = 0 AndAlso InstallID IsNot Nothing Then
            Return InstallID.ToString()
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The overload without arguments asks the DLL to activate on its own. The overload below
    ''' instead hands it a response text the caller already obtained from the activation server.
    ''' </summary>
    Public Overloads Function Activate() As Integer
        Activate = Lib4TeamActivate(m_hModule)
    End Function

    Public Overloads Function Activate(ByVal ResponseFromServer As String) As Integer
        Return Lib4TeamActivateWithRSP(m_hModule, ResponseFromServer)
    End Function

    Public Function AddAboutMenu(ByVal objExplorer As Object) As Integer
        AddAboutMenu = Lib4TeamAddAboutMenu(m_hModule, objExplorer)
    End Function

    Public Function CreateLog(ByVal bErr As Boolean, ByVal strFileName As String, ByVal strComponentName As String, ByVal strComponentVer As String, ByVal eLogLevel As eLogLevel)
        CreateLog = Lib4TeamCreateLog(m_hModule, bErr, strFileName, strComponentName, strComponentVer, eLogLevel)
    End Function

    Public Function GetRest() As Integer
        ' With no module handle, the handle-less export is called. Once InitNET has stored a
        ' non-zero handle, the "2" export receives it instead.
        If m_hModule = 0 Then
            GetRest = Lib4TeamRestNET()
        Else
            GetRest = Lib4TeamRestNET2(m_hModule)
        End If
    End Function

    Public Function GetWorkingMode() As Integer
        ' Chooses between the handle-less and handle-taking export the same way GetRest does.
        If m_hModule = 0 Then
            GetWorkingMode = Lib4TeamGetWorkingMode()
        Else
            GetWorkingMode = Lib4TeamGetWorkingMode2(m_hModule)
        End If
    End Function

    Public Function GetFreeRestDays() As Integer
        ' Chooses the export by whether m_hModule is zero, exactly as GetRest does.
        If m_hModule = 0 Then
            GetFreeRestDays = Lib4TeamRestFree()
        Else
            GetFreeRestDays = Lib4TeamRestFree2(m_hModule)
        End If
    End Function

    Private Function GetX(ByRef Value As Byte, ByVal Idx As Byte) As Integer
        GetX = Lib4TeamGetX(m_hModule, Value, Idx)
    End Function

    Public Function InitComplete() As Integer
        InitComplete = Lib4TeamInitComplete(m_hModule)
    End Function

    ''' You should call this function in .NET.
    Public Function InitNET(ByRef pParams As CLib4TeamInitParams) As Integer
        ' Clearing the handle makes every later wrapper pass zero, and sends the three rest and
        ' mode queries to their handle-less exports.
        m_hModule = 0
        InitNET = Lib4TeamInitNET(pParams)
    End Function

    Public Function GetInstallDate() As DateTime
        ' Starts at zero so that, if the DLL writes nothing, FromOADate returns the OLE Automation
        ' epoch rather than failing.
        Dim retVal As Double = 0
        Lib4TeamGetInstallDate(m_hModule, retVal)
        ' The DLL reports the install date as an OLE Automation date, a Double of days since the
        ' epoch with the time as the fraction, for example 1.5 meaning one and a half days later.
        Return DateTime.FromOADate(retVal)
    End Function

    ''' You should call this function from UDF, VBA or AddIn.
    Public Function InitNET(ByVal hModule As IntPtr, ByRef pParams As CLib4TeamInitParams) As Integer
        ' The handle is stored before the native call, so it stays in m_hModule even if
        ' initialisation returns an error.
        m_hModule = hModule
        InitNET = Lib4TeamInitNET2(hModule, pParams)
    End Function

    Public Function LogMsg(ByVal strText As String, ByVal nErrNo As Integer, ByVal strPoint As String, ByVal eType As ELogType, ByVal eLevel As eLogLevel) As Integer
        LogMsg = Lib4TeamLogMsg(m_hModule, strText, nErrNo, strPoint, eType, eLevel)
    End Function

    Public Function LogMsgEx(ByVal strText As String, ByVal nErrNo As Integer, ByVal strPoint As String, ByVal eType As ELogType, ByVal eLevel As eLogLevel, ByVal nIndex As Integer) As Integer
        LogMsgEx = Lib4TeamLogMsgEx(m_hModule, strText, nErrNo, strPoint, eType, eLevel, nIndex)
    End Function

    Public Function ReportProblem() As Integer
        ReportProblem = Lib4TeamReportProblem(m_hModule)
    End Function

    Public Function BuyOnline() As Integer
        BuyOnline = Lib4TeamBuyOnline(m_hModule)
    End Function

    Public Function GoToSupport() As Integer
        GoToSupport = Lib4TeamSupport(m_hModule)
    End Function

    Public Function CheckForUpdates() As Integer
        CheckForUpdates = Lib4TeamCheckForUpdates(m_hModule)
    End Function

    Public Function VBReportProblem() As Integer
        VBReportProblem = Lib4TeamVBReportProblem(m_hModule)
    End Function

    Private Function SetX(ByVal Value As Byte, ByVal Idx As Byte) As Integer
        SetX = Lib4TeamSetX(m_hModule, Value, Idx)
    End Function

    Public Function ShowAbout() As Integer
        ShowAbout = Lib4TeamShowAbout(m_hModule)
    End Function

    Public Function ShowLimits(Optional ByVal strLimitsCaption As String = "", Optional ByVal strLimitsBody As String = "", Optional ByVal OwnerWindowHandle As Integer = 0) As Integer
        ' The native function takes the owner window first, while the wrapper takes it last so
        ' that it can be optional. Leaving every argument out sends zero and two empty strings.
        ShowLimits = Lib4TeamShowLimits(m_hModule, OwnerWindowHandle, strLimitsCaption, strLimitsBody)
    End Function

    Public Function ShowCustomHTMLDialog() As Integer
        ShowCustomHTMLDialog = Lib4TeamShowCustomHTML(m_hModule)
    End Function

    Public Function AutoActivate(ByVal strCode As String) As Integer
        AutoActivate = Lib4TeamAutoActivate(m_hModule, strCode)
    End Function

    Public Function ShowContextHelp(ByVal strContextID As String) As Integer
        ShowContextHelp = Lib4TeamShowContextHelp(m_hModule, strContextID)
    End Function

    Public Function ShowWelcomeScreen(ByVal bIgnoreDontShow As Boolean, ByVal bEnableAboutButton As Boolean)
        ShowWelcomeScreen = Lib4TeamShowWelcomeScreen(m_hModule, bIgnoreDontShow, bEnableAboutButton)
    End Function

    Public Function ShowTrialOver() As Integer
        ShowTrialOver = Lib4TeamShowTrialOver(m_hModule)
    End Function

    Public Function RetrieveLicense(ByVal OrderID As String, ByVal ProductID As String, ByRef license As LICENSESTRUCT) As Integer
        ' Len returns 0 for both Nothing and an empty string. A missing product ID is therefore
        ' normalised to String.Empty, so the field holds a real empty string rather than Nothing
        ' when the structure is marshalled.
        If Len(license.strProductID) = 0 Then
            license.strProductID = String.Empty
        End If
        RetrieveLicense = Lib4TeamRetrieveLicense(OrderID, ProductID, license, m_hModule)
    End Function

    Public Function SetLanguage() As Integer
        SetLanguage = Lib4TeamSetLanguage(m_hModule)
    End Function

    Public Function Deactivate(ByVal DeactivationMode As DeactivationMode) As Integer
        Return Lib4TeamDeactivate(m_hModule, DeactivationMode)
    End Function

    ' Sets initial params. You can modify the structure and overwrite parameters on your own.
    Public Sub InitParams(ByRef ip As CLib4TeamInitParams, ByVal sExecutingAssemblyLocation As String)

        ' The size is taken from the unmanaged layout of the structure rather than the managed
        ' one, so the DLL can check it received the layout it expects. It must stay consistent
        ' with the structure definition.
        ip.nSize = Marshal.SizeOf(ip)
        ' The licence mode and a 14-day trial period are the defaults. Zero in every pfunc field
        ' means no callback is registered for that event.
        ip.eLicMode = eLicMode.licmComp
        ip.polApp = Nothing
        ip.nTrialPeriod = 14
        ip.pfuncQuickStart = 0
        ip.pfuncOnLogInit = 0
        ip.pfuncOnReport = 0
        ip.bQuet = False
        ip.pfuncActivationSuccessful = 0
        ' Protocol version 1 is sent unless the caller changes it after this method returns.
        ip.nProtocolVersion = 1
        ip.pCustIDString = 0
        ip.bCheckDomain = False
        ip.strAddinPath = 0
        ip.bDisableWelcomeScr = False
        ip.pWelcomeScrSize = 0
        ip.pfuncLanguage = 0
        ip.pfuncOnSetLanguage = 0
        ip.pfuncVBOnReport = 0

        ' Language defaults to "EN" and can be overwritten before InitNET is called.
        ip.strLanguage = "EN" ' Default English
        ' Each version-resource field is read through a fresh FileVersionInfo.GetVersionInfo call
        ' on the same path. The company name, product name and internal name are the values marked
        ' mandatory.
        ip.strCompanyName = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).CompanyName.ToString ' !Mandatory!
        ip.strProductName = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).ProductName.ToString ' !Mandatory!

        Dim str As String = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).InternalName.ToString  ' !Mandatory! The name of the file, not add-in
        ' Mid keeps everything except the last four characters, so an internal name of "Tool.dll"
        ' becomes "Tool". This assumes a three-letter extension plus its dot.
        ip.strInternalName = Mid(str, 1, Len(str) - 4) ' Internal name has extensions (i.e. ".dll")

        ip.strProductVersion = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).ProductVersion.ToString
        ip.strComments = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).Comments.ToString
        ip.strFileDescription = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).FileDescription.ToString
        ip.strLegalCopyright = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).LegalCopyright.ToString
        ip.strProductURL = ""
        ip.strCompanyShortName = "" ' Empty
        ' The short product name reuses the full product name, while the short company name is
        ' left empty.
        ip.strProductShortName = FileVersionInfo.GetVersionInfo(sExecutingAssemblyLocation).ProductName.ToString

        ' The zero minimum and maximum values for both activated and trial modes are marked "Not
        ' visible" by the comments, and lDaysAfterReset is measured in days.
        ip.lMin_Activated = 0 'Not visible
        ip.lMax_Activated = 0 'Not visible
        ip.lDaysAfterReset = 0 'Days

        ip.strActivationSuccMsg = "" ' Default message; Notification for successful product activation!
        ip.lMin_Trial = 0 'Not visible
        ip.lMax_Trial = 0 'Not visible

        ' Zero handles for the logos and main icon are the invalid-handle value, so no custom
        ' images are supplied.
        ip.hLogoAbout = 0 'Invalid handle
        ip.hLogo = 0 'Invalid handle
        ip.hMainIcon = 0 'Invalid handle

        ip.strUserName = "" ' Optional
        ip.strUserEmail = "" ' Optional
        ip.strErrorLog = "" ' The name of the text file of the Error Log
        ' GetDirectoryName drops the file name, and the added backslash leaves a trailing
        ' separator, so "C:\AddIns\Tool.dll" gives "C:\AddIns\".
        ip.strAppPath = System.IO.Path.GetDirectoryName(sExecutingAssemblyLocation).ToString + "\" 'Optional
        ' The mail-creation counters and the custom ID string start at zero or empty, and user-ID
        ' encryption stays enabled because bDoNotEncryptUserID is False.
        ip.bDoNotEncryptUserID = False
        ip.nCreateInfoMail = 0
        ip.nCreateTrialOverMail = 0
        ip.strCustIDString = ""
        ' Empty limit and expiry texts are sent here, and ShowLimits can pass its own caption and
        ' body later.
        ip.strLimitsBody = "" 'New in Version 1.1.1
        ip.strLimitsCaption = "" 'New in Version 1.1.1
        ip.strExpBody = "" 'New in Version 1.1.1
        ip.strExpCaption = "" 'New in Version 1.1.1
        ip.strExpHeader = "" 'New in Version 1.1.1
        ip.pfuncOnActivation = 0 'New in Version 1.1.1
        ip.pfuncOnDialogEvent = 0 'New in Version 1.1.1
        ' This callback field is set with IntPtr.Zero rather than the literal 0 used for the other
        ' pfunc fields, but it likewise registers no handler.
        ip.pfuncOnTrialNotify = IntPtr.Zero
        ip.nCreateFreeReminderMail = 0
        ' Zero welcome-content width and height are sent alongside the zero pWelcomeScrSize set
        ' above.
        ip.welcomeContentWidth = 0
        ip.welcomeContentHeight = 0

    End Sub
End Class
