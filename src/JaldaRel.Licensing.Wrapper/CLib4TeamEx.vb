' Extends CLib4Team with a managed front end for the parameter block `m_p.v` that the base class
' hands to the native Lib4Team library. InitParamsWrp fills that block from .NET values and owns
' any unmanaged memory it points at. ResParamsWrp holds three BSTR strings that are returned to
' native code on request. Native callbacks go to delegates kept in fields and are raised as .NET
' events. Settings made through Params and event subscriptions change `m_p.v`, and
' InitNET(hModule) later passes that block to the base InitNET, so they belong before that call.
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Public Class CLib4TeamEx
    Inherits CLib4Team
    ''' <summary>
    ''' Holds the native parameter structure `v` and keeps alive the managed objects and unmanaged
    ''' blocks whose handles or addresses are stored in it.
    ''' </summary>
    Class InitParamsWrp
        ''' <summary>
        ''' Equals Integer.MaxValue and marks an integer field as unset; the P6xx getters show such
        ''' a field as "" and ParamParse maps "" back to it.
        ''' </summary>
        Const INT_EMPTY As Integer = 2147483647
        Public v As CLib4TeamInitParams
        ''' <summary>
        ''' Unmanaged block holding a WelcomeScrSize. It is written by SetWelcomeScrRect and freed
        ''' there on replacement or in Dispose.
        ''' </summary>
        Private m_prcWelcomeScr As IntPtr
        Private m_icoMain As Icon
        'save handles
        Private m_bmpLogo As Bitmap
        Private m_bmpLogoAbout As Bitmap

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Bit flags that are tested with And in SetCurrentUserFrom. All = -1 has every bit set, so
        ''' it selects all three fields.
        ''' </summary>
        Public Enum ESetCurrentUser As Integer
            None = 0
            SetCustIDString = 1
            SetUserName = 2
            SetUserEmail = 4
            All = -1
        End Enum


        ''' <summary>
        ''' Stores polApp in the block even when it is Nothing; the user lookup runs only when an
        ''' object is given and at least one flag is set, otherwise the result is 0.
        ''' </summary>
        Public Function SetOLApp(polApp As Object, eFlags As ESetCurrentUser) As Integer
            v.polApp = polApp
            If polApp IsNot Nothing And eFlags <> 0 Then
                Return SetCurrentUserFrom(polApp, True, eFlags)
            End If
            Return 0
        End Function

        Public Function SetCurrentUserFromRDO(rdoSession As Object, eFlags As ESetCurrentUser) As Integer
            Return SetCurrentUserFrom(rdoSession, False, eFlags)
        End Function

        ''' <summary>
        ''' Asks the native library for the current user's name and email in 256-char ANSI buffers,
        ''' then copies the chosen fields. The email fills both the customer ID string and the user
        ''' email. On success the function reaches its end and returns the Integer default, 0.
        ''' </summary>
        Private Function SetCurrentUserFrom(oOLAppOrRDOSession As Object, bOLApp As Boolean, eFlags As ESetCurrentUser) As Integer
            Dim sName As New StringBuilder(256)
            Dim sEmail As New StringBuilder(256)
            Dim nRet As Integer
            Try
                nRet = LibToolsGetOLCurrentUser(oOLAppOrRDOSession, bOLApp, sName, sName.Capacity, sEmail, sEmail.Capacity)
                ' A nonzero native code is returned as is and leaves every field unchanged.
                If nRet <> 0 Then Return nRet
                If (eFlags And ESetCurrentUser.SetCustIDString) <> 0 Then
                    v.strCustIDString = sEmail.ToString
                End If
                If (eFlags And ESetCurrentUser.SetUserName) <> 0 Then
                    v.strUserName = sName.ToString
                End If
                If (eFlags And ESetCurrentUser.SetUserEmail) <> 0 Then
                    v.strUserEmail = sEmail.ToString
                End If
            Catch ex As Exception
                ' Any managed exception, such as a failed DLL load or a marshaling error, is
                ' turned into the fixed code -666.
                Return -666
            End Try
        End Function

        ''' <summary>
        ''' The activated bounds are always written. The three optional values are first reset to
        ''' INT_EMPTY, so passing Nothing clears any earlier value instead of keeping it.
        ''' </summary>
        Public Sub SetMinMaxVer(lMinActivated As Integer, lMaxActivated As Integer, plDaysAfterReset As Integer?, plMinTrial As Integer?, plMaxTrial As Integer?)
            v.lMin_Activated = lMinActivated
            v.lMax_Activated = lMaxActivated
            v.lDaysAfterReset = INT_EMPTY
            v.lMin_Trial = INT_EMPTY
            v.lMax_Trial = INT_EMPTY
            If plDaysAfterReset IsNot Nothing Then v.lDaysAfterReset = plDaysAfterReset.Value
            If plMinTrial IsNot Nothing Then v.lMin_Trial = plMinTrial.Value
            If plMaxTrial IsNot Nothing Then v.lMax_Trial = plMaxTrial.Value
        End Sub

        ''' <summary>
        ''' Stores the icon handle and two new GDI bitmap handles made by GetHbitmap in the native
        ''' block.
        ''' </summary>
        Public Sub SetGraphics(icoMain As Icon, bmpLogo As Bitmap, bmpLogoAbout As Bitmap)
            v.hMainIcon = icoMain.Handle
            v.hLogo = bmpLogo.GetHbitmap
            v.hLogoAbout = bmpLogoAbout.GetHbitmap

            ' Keeping references to the managed objects stops them from being collected, so the
            ' icon handle stored above stays tied to a live Icon.
            m_icoMain = icoMain
            m_bmpLogo = bmpLogo
            m_bmpLogoAbout = bmpLogoAbout
        End Sub
        ''' <summary>
        ''' Computes an outer window size around an HTML area of the given size and centers it in
        ''' the owner rectangle, or in the primary screen's working area when no owner is given.
        ''' </summary>
        Public Sub SetWelcomeScrRect(nHtmlWidth As Integer, nHtmlHeight As Integer, prcOwner As Rectangle?)
            Dim ssiBorderSize As Size = SystemInformation.FixedFrameBorderSize
            Dim siCaption = SystemInformation.CaptionHeight
            'add border at right and top corner
            Dim nWidth As Integer = ssiBorderSize.Width + 8 + nHtmlWidth + 10 + ssiBorderSize.Width
            Dim nHeight As Integer = ssiBorderSize.Height + siCaption + 8 + nHtmlHeight + 80 + ssiBorderSize.Height

            Dim rcWorkingArea As Rectangle = If(prcOwner Is Nothing, Screen.PrimaryScreen.WorkingArea, prcOwner.Value)


            Dim scrSize As New WelcomeScrSize
            ' Centering example: in a 1920x1040 working area at 0,0 a width of 424 gives X =
            ' (1920-424)/2 = 748.
            scrSize.nX = rcWorkingArea.Left + (rcWorkingArea.Width - nWidth) / 2
            scrSize.nY = rcWorkingArea.Top + (rcWorkingArea.Height - nHeight) / 2
            scrSize.nCx = nWidth
            scrSize.nCy = nHeight
            ' Frees the previous block before allocating a new one, so repeated calls keep only
            ' one allocation alive.
            If (m_prcWelcomeScr <> IntPtr.Zero) Then
                Marshal.FreeHGlobal(m_prcWelcomeScr)
                m_prcWelcomeScr = IntPtr.Zero
            End If
            ' The new block is filled with fDeleteOld False because it has just been allocated and
            ' holds no old data to release.
            m_prcWelcomeScr = Marshal.AllocHGlobal(Marshal.SizeOf(scrSize))
            Marshal.StructureToPtr(scrSize, m_prcWelcomeScr, False)
            v.pWelcomeScrSize = m_prcWelcomeScr
        End Sub
        ''' <summary>
        ''' The string properties map Nothing to "" in both directions, so callers never see Nothing
        ''' and the block never gets it through these setters.
        ''' </summary>
        Public Property P601 As String
            Get
                Return IIf(v.strProductURL Is Nothing, "", v.strProductURL)
            End Get
            Set(value As String)
                v.strProductURL = IIf(value Is Nothing, "", value)
            End Set
        End Property
        Public Property P602 As String
            Get
                Return IIf(v.strCompanyShortName Is Nothing, "", v.strCompanyShortName)
            End Get
            Set(value As String)
                v.strCompanyShortName = IIf(value Is Nothing, "", value)
            End Set
        End Property
        Public Property P603 As String
            Get
                Return IIf(v.strProductShortName Is Nothing, "", v.strProductShortName)
            End Get
            Set(value As String)
                v.strProductShortName = IIf(value Is Nothing, "", value)
            End Set
        End Property
        ''' <summary>
        ''' The integer properties use strings so that "" can mean INT_EMPTY. A setter given
        ''' non-numeric text throws from Integer.Parse and leaves the field as it was.
        ''' </summary>
        Public Property P605 As String
            Get
                Return IIf(v.lMin_Activated = INT_EMPTY, "", v.lMin_Activated.ToString)
            End Get
            Set(value As String)
                v.lMin_Activated = ParamParse(value)
            End Set
        End Property
        Public Property P606 As String
            Get
                Return IIf(v.lMax_Activated = INT_EMPTY, "", v.lMax_Activated.ToString)
            End Get
            Set(value As String)
                v.lMax_Activated = ParamParse(value)
            End Set
        End Property
        Public Property P607 As String
            Get
                Return IIf(v.lDaysAfterReset = INT_EMPTY, "", v.lDaysAfterReset.ToString)
            End Get
            Set(value As String)
                v.lDaysAfterReset = ParamParse(value)
            End Set
        End Property
        Public Property P609 As String
            Get
                Return IIf(v.strActivationSuccMsg Is Nothing, "", v.strActivationSuccMsg)
            End Get
            Set(value As String)
                v.strActivationSuccMsg = IIf(value Is Nothing, "", value)
            End Set
        End Property
        Public Property P611 As String
            Get
                Return IIf(v.lMin_Trial = INT_EMPTY, "", v.lMin_Trial.ToString)
            End Get
            Set(value As String)
                v.lMin_Trial = ParamParse(value)
            End Set
        End Property
        Public Property P612 As String
            Get
                Return IIf(v.lMax_Trial = INT_EMPTY, "", v.lMax_Trial.ToString)
            End Get
            Set(value As String)
                v.lMax_Trial = ParamParse(value)
            End Set
        End Property
        ''' <summary>
        ''' Nothing or "" gives INT_EMPTY; any other text must parse as an Integer, for example "30"
        ''' gives 30.
        ''' </summary>
        Private Function ParamParse(value As String) As Integer
            If String.IsNullOrEmpty(value) Then
                Return INT_EMPTY
            End If
            Return Integer.Parse(value)
        End Function

        ''' <summary>
        ''' Releases only the welcome-screen block. The bitmaps and icon are left to their owners.
        ''' </summary>
        Friend Sub Dispose()
            If (m_prcWelcomeScr <> IntPtr.Zero) Then
                Marshal.FreeHGlobal(m_prcWelcomeScr)
                m_prcWelcomeScr = IntPtr.Zero
            End If
        End Sub
    End Class
    Structure FileSearchMask
        Dim sDir As String
        Dim sNameExtMask As String
    End Structure
    ''' <summary>
    ''' Keeps three unmanaged BSTRs in a PARAMS struct that Callback_OnSetLanguage returns to native
    ''' code by value. The wrapper keeps ownership, and its Dispose frees them.
    ''' </summary>
    Class ResParamsWrp
        Friend Structure PARAMS
            Public bstrFileDescription As IntPtr
            Public bstrComments As IntPtr
            Public bstrLegalCopyright As IntPtr
        End Structure
        Friend rp As PARAMS
        Friend Sub New()

        End Sub
        Public Property FileDescription() As String
            Get
                Return GetBSTR(rp.bstrFileDescription)
            End Get
            Set(ByVal value As String)
                SetBSTR(rp.bstrFileDescription, value)
            End Set
        End Property
        Public Property Comments() As String
            Get
                Return GetBSTR(rp.bstrComments)
            End Get
            Set(ByVal value As String)
                SetBSTR(rp.bstrComments, value)
            End Set
        End Property
        Public Property LegalCopyright() As String
            Get
                Return GetBSTR(rp.bstrLegalCopyright)
            End Get
            Set(ByVal value As String)
                SetBSTR(rp.bstrLegalCopyright, value)
            End Set
        End Property
        Friend Sub Dispose()
            FreeBSTR(rp.bstrFileDescription)
            FreeBSTR(rp.bstrComments)
            FreeBSTR(rp.bstrLegalCopyright)
        End Sub
        ''' <summary>
        ''' A zero pointer reads back as Nothing, which differs from the "" that SetBSTR stores for
        ''' empty input.
        ''' </summary>
        Private Function GetBSTR(ptr As IntPtr) As String
            If ptr = IntPtr.Zero Then Return Nothing
            Return Marshal.PtrToStringBSTR(ptr)
        End Function

        ''' <summary>
        ''' Replaces a BSTR: the old one is freed first, then a new one is allocated. In VB `str =
        ''' Nothing` is true for both Nothing and "", so either gives an empty BSTR rather than a
        ''' zero pointer.
        ''' </summary>
        Private Sub SetBSTR(ByRef ptr As IntPtr, str As String)
            FreeBSTR(ptr)
            If str = Nothing Then
                ptr = Marshal.StringToBSTR("")
            Else
                ptr = Marshal.StringToBSTR(str)
            End If
        End Sub

        ''' <summary>
        ''' Sets the pointer to zero after freeing it, so a second free or a Dispose after SetBSTR
        ''' does nothing.
        ''' </summary>
        Private Sub FreeBSTR(ByRef ptr As IntPtr)
            If ptr <> IntPtr.Zero Then
                Marshal.FreeBSTR(ptr)
                ptr = IntPtr.Zero
            End If

        End Sub
    End Class
    ''' <summary>
    ''' These values are passed through as plain Integers by Callback_OnDialogEvent; numbers not
    ''' listed here still reach handlers as unnamed enum values.
    ''' </summary>
    Public Enum EDialog As Integer
        Welcome = 1
    End Enum
    Public Enum EDialogEvent As Integer
        Close = &H10
    End Enum
    Public Enum EDialogResult As Integer
        OK = 1
        Cancel = 2
    End Enum

    ''' <summary>
    ''' Native-facing signatures; each is turned into a function pointer with
    ''' Marshal.GetFunctionPointerForDelegate.
    ''' </summary>
    Private Delegate Function DelegateQuickStart() As Integer
    Private Delegate Function DelegateLanguage() As IntPtr
    Private Delegate Function DelegateSetLanguage() As ResParamsWrp.PARAMS
    Private Delegate Function DelegateOnReport(lpszaOtherLog As IntPtr) As Integer

    Private Delegate Function DelegateOnActivation(httpLink As String) As String
    Private Delegate Function DelegateOnDialogEvent(hwndDialog As IntPtr, nDialog As Integer, eEvent As Integer, wParam As IntPtr, lParam As IntPtr) As Integer

    Private Delegate Function DelegateOnTrialNotify() As Integer

    Public Delegate Sub OnQuickStartEventHandler()
    Public Delegate Sub OnReportEventHandler(ByRef sOtherLog As String)
    Public Delegate Sub OnActivationEventHandler(httpLink As String, ByRef guid As String)
    Public Delegate Sub OnDialogEventHandler(hwndDialog As IntPtr, eDialog As EDialog, eEvent As EDialogEvent, wParam As IntPtr, lParam As IntPtr, ByRef nResult As Integer)


    ''' <summary>
    ''' Each custom event keeps its own handler list. The first AddHandler publishes the native
    ''' function pointer, and removing the last handler clears it so the library no longer calls
    ''' back.
    ''' </summary>
    Private m_lstOnQuickStartHandler As New ArrayList
    Public Custom Event OnQuickStart As OnQuickStartEventHandler
        AddHandler(value As OnQuickStartEventHandler)
            m_lstOnQuickStartHandler.Add(value)
            ' Only sets the pointer when it is zero, so adding a second handler does not publish
            ' it again.
            If m_p.v.pfuncQuickStart = IntPtr.Zero Then
                m_p.v.pfuncQuickStart = Marshal.GetFunctionPointerForDelegate(m_fnQuickStart)
            End If
        End AddHandler
        RemoveHandler(value As OnQuickStartEventHandler)
            m_lstOnQuickStartHandler.Remove(value)
            If m_lstOnQuickStartHandler.Count = 0 Then
                m_p.v.pfuncQuickStart = IntPtr.Zero
            End If
        End RemoveHandler
        RaiseEvent()
            ' Handlers run in the order they were added; the shared ByRef arguments of the other
            ' events let a later handler see or overwrite what an earlier one set.
            For Each handler As OnQuickStartEventHandler In m_lstOnQuickStartHandler
                If handler IsNot Nothing Then
                    handler.Invoke()
                End If
            Next
        End RaiseEvent
    End Event

    Public Event OnTrialNotify()
    Public Event OnLanguage(ByRef sLangID As String)
    Public Event OnSetLanguage(rp As ResParamsWrp)
    Private m_lstOnReportHandler As New ArrayList
    Public Custom Event OnReport As OnReportEventHandler
        AddHandler(value As OnReportEventHandler)
            m_lstOnReportHandler.Add(value)
            If m_p.v.pfuncOnReport = IntPtr.Zero Then
                m_p.v.pfuncOnReport = Marshal.GetFunctionPointerForDelegate(m_fnOnReport)
            End If
        End AddHandler
        RemoveHandler(value As OnReportEventHandler)
            m_lstOnReportHandler.Remove(value)
            If m_lstOnReportHandler.Count = 0 Then
                m_p.v.pfuncOnReport = IntPtr.Zero
            End If
        End RemoveHandler
        RaiseEvent(ByRef sOtherLog As String)
            For Each handler As OnReportEventHandler In m_lstOnReportHandler
                If handler IsNot Nothing Then
                    handler.Invoke(sOtherLog)
                End If
            Next
        End RaiseEvent
    End Event
    Private m_lstOnActivationHandler As New ArrayList
    Public Custom Event OnActivation As OnActivationEventHandler
        AddHandler(value As OnActivationEventHandler)
            m_lstOnActivationHandler.Add(value)
            If m_p.v.pfuncOnActivation = IntPtr.Zero Then
                m_p.v.pfuncOnActivation = Marshal.GetFunctionPointerForDelegate(m_fnOnActivation)
            End If
        End AddHandler
        RemoveHandler(value As OnActivationEventHandler)
            m_lstOnActivationHandler.Remove(value)
            If m_lstOnActivationHandler.Count = 0 Then
                m_p.v.pfuncOnActivation = IntPtr.Zero
            End If
        End RemoveHandler
        RaiseEvent(httpLink As String, ByRef guid As String)
            For Each handler As OnActivationEventHandler In m_lstOnActivationHandler
                If handler IsNot Nothing Then
                    handler.Invoke(httpLink, guid)
                End If
            Next
        End RaiseEvent
    End Event
    Private m_lstOnDialogEventHandler As New ArrayList
    Public Custom Event OnDialogEvent As OnDialogEventHandler
        AddHandler(value As OnDialogEventHandler)
            m_lstOnDialogEventHandler.Add(value)
            If m_p.v.pfuncOnDialogEvent = IntPtr.Zero Then
                m_p.v.pfuncOnDialogEvent = Marshal.GetFunctionPointerForDelegate(m_fnOnDialogEvent)
            End If
        End AddHandler
        RemoveHandler(value As OnDialogEventHandler)
            m_lstOnDialogEventHandler.Remove(value)
            If m_lstOnDialogEventHandler.Count = 0 Then
                m_p.v.pfuncOnDialogEvent = IntPtr.Zero
            End If
        End RemoveHandler
        RaiseEvent(hwndDialog As IntPtr, eDialog As EDialog, eEvent As EDialogEvent, wParam As IntPtr, lParam As IntPtr, ByRef nResult As Integer)
            For Each handler As OnDialogEventHandler In m_lstOnDialogEventHandler
                If handler IsNot Nothing Then
                    handler.Invoke(hwndDialog, eDialog, eEvent, wParam, lParam, nResult)
                End If
            Next
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Created with the instance so the constructor can fill `m_p.v` through InitParams before any
    ''' other setup.
    ''' </summary>
    Private m_p As New InitParamsWrp
    Private m_rp As ResParamsWrp

    ''' <summary>
    ''' These delegates are kept in fields for the life of the object so the garbage collector
    ''' cannot reclaim them while native code holds their function pointers.
    ''' </summary>
    Private m_fnQuickStart As DelegateQuickStart
    Private m_fnLanguage As DelegateLanguage
    Private m_fnOnSetLanguage As DelegateSetLanguage
    Private m_fnOnReport As DelegateOnReport
    Private m_fnOnActivation As DelegateOnActivation
    Private m_fnOnDialogEvent As DelegateOnDialogEvent

    Private m_fnOnTrialNotify As DelegateOnTrialNotify


    ''' <summary>
    ''' Initializes the block from the assembly location, then sets the product short name as both
    ''' short and internal name. Language, report, set-language and trial-notify callbacks are
    ''' published at once; activation, log-init and quick-start stay zero until an event handler is
    ''' added.
    ''' </summary>
    Public Sub New(sExecutingAssemblyLocation As String, strProductShortName As String, strCompanyShortName As String)
        InitParams(m_p.v, sExecutingAssemblyLocation)
        m_p.v.strProductShortName = strProductShortName
        m_p.v.strInternalName = strProductShortName
        m_p.v.strCompanyShortName = strCompanyShortName
        m_rp = New ResParamsWrp

        'pre-create strongtyped callbacks
        m_fnQuickStart = New DelegateQuickStart(AddressOf Callback_OnQuickStart)
        m_fnLanguage = New DelegateLanguage(AddressOf Callback_OnLanguage)
        m_fnOnSetLanguage = New DelegateSetLanguage(AddressOf Callback_OnSetLanguage)
        m_fnOnReport = New DelegateOnReport(AddressOf Callback_OnReport)
        m_fnOnActivation = New DelegateOnActivation(AddressOf Callback_OnActivation)
        m_fnOnDialogEvent = New DelegateOnDialogEvent(AddressOf Callback_OnDialogEvent)
        m_fnOnTrialNotify = New DelegateOnTrialNotify(AddressOf Callback_OnTrialNotify)

        'real pointers to callbacks
        m_p.v.pfuncLanguage = Marshal.GetFunctionPointerForDelegate(m_fnLanguage)

        m_p.v.pfuncOnActivation = IntPtr.Zero

        m_p.v.pfuncOnLogInit = IntPtr.Zero

        m_p.v.pfuncOnReport = Marshal.GetFunctionPointerForDelegate(m_fnOnReport)

        m_p.v.pfuncOnSetLanguage = Marshal.GetFunctionPointerForDelegate(m_fnOnSetLanguage)

        m_p.v.pfuncQuickStart = IntPtr.Zero

        m_p.v.pfuncOnTrialNotify = Marshal.GetFunctionPointerForDelegate(m_fnOnTrialNotify)
    End Sub

    Public ReadOnly Property Params As InitParamsWrp
        Get
            Return m_p
        End Get
    End Property

    Public Overloads Function InitNET() As Integer
        Return InitNET(IntPtr.Zero)
    End Function
    ''' <summary>
    ''' Both overloads that take an external parameter block throw every time; callers must use the
    ''' overloads that take no block.
    ''' </summary>
    Public Overloads Function InitNET(ByRef pParams As CLib4TeamInitParams) As Integer
        Throw New Exception("InitNET(pParams) is deprecated, use InitNET() or InitNET(hModule)")
    End Function
    Public Overloads Function InitNET(hModule As IntPtr, ByRef pParams As CLib4TeamInitParams) As Integer
        Throw New Exception("InitNET(hModule,pParams) is deprecated, use InitNET() or InitNET(hModule)")
    End Function

    Public Overloads Function InitNET(hModule As IntPtr) As Integer
        m_rp.Comments = m_p.v.strComments
        m_rp.FileDescription = m_p.v.strFileDescription
        m_rp.LegalCopyright = m_p.v.strLegalCopyright

        Dim nRetVal As Integer
        If hModule = IntPtr.Zero Then
            nRetVal = MyBase.InitNET(m_p.v)
        Else
            nRetVal = MyBase.InitNET(hModule, m_p.v)
        End If
        Return nRetVal
    End Function

    ''' <summary>
    ''' Flattens the FileSearchMask array into two parallel string arrays, for example two masks
    ''' give cOtherMask 2 and arrays of length 2. It calls the native compressor with the base
    ''' class's module handle and a 512-char output buffer.
    ''' </summary>
    Public Function CompressLogs(ByRef sOutFilename As String, Optional bSkipMainLogs As Boolean = True, Optional arOtherLogs As FileSearchMask() = Nothing) As Integer
        Dim sbOutFilename As New StringBuilder(512)
        sOutFilename = ""
        Dim cOtherMask = 0
        Dim arOtherDir() As String = Nothing
        Dim arOtherMask() As String = Nothing
        ' With no extra masks, the count stays 0 and both arrays are passed as Nothing.
        If arOtherLogs IsNot Nothing AndAlso arOtherLogs.Length > 0 Then
            cOtherMask = arOtherLogs.Length
            ReDim arOtherDir(cOtherMask - 1)
            ReDim arOtherMask(cOtherMask - 1)
            For i = 0 To cOtherMask - 1
                arOtherDir(i) = arOtherLogs(i).sDir
                arOtherMask(i) = arOtherLogs(i).sNameExtMask
            Next
        End If

        ' Starts at -1 and becomes the native result or -666 on a managed exception. sOutFilename
        ' stays "" in the exception case.
        Dim nRet As Integer = -1
        Try
            nRet = LibToolsCompressLogs(Me.m_hModule, bSkipMainLogs, cOtherMask, arOtherDir, arOtherMask, sbOutFilename, sbOutFilename.Capacity)
            sOutFilename = sbOutFilename.ToString
        Catch ex As Exception
            nRet = -666
        End Try
        Return nRet
    End Function

    <DllImport("Lib4Team.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Protected Shared Function LibToolsGetOLCurrentUser(<MarshalAs(UnmanagedType.IDispatch)>
                                                       polApp As Object,
                                                       bOLApp As Boolean,
                                                       <MarshalAs(UnmanagedType.LPStr)>
                                                       szName As StringBuilder,
                                                       cchName As Integer,
                                                       <MarshalAs(UnmanagedType.LPStr)>
                                                       szEmail As StringBuilder,
                                                       cchEmail As Integer) As Integer
    End Function


    <DllImport("Lib4Team.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Protected Shared Function LibToolsCompressLogs(hModule As IntPtr, bSkipMainLogs As Boolean, cOtherMask As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> arOtherDir() As String, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> arOtherMask() As String, <MarshalAs(UnmanagedType.LPStr)> szOutFilename As StringBuilder, cchOutFilename As Integer) As Integer
    End Function
#Region "Callbacks"

    Private Function Callback_OnQuickStart() As Integer
        RaiseEvent OnQuickStart()
        Return 0
    End Function
    ''' <summary>
    ''' Lets handlers change the language string, stores the result back into the block, and returns
    ''' a newly allocated BSTR copy on every call. This method keeps no reference to it.
    ''' </summary>
    Private Function Callback_OnLanguage() As IntPtr
        Dim sLang As String = Params.v.strLanguage
        RaiseEvent OnLanguage(sLang)
        Params.v.strLanguage = sLang
        Return Marshal.StringToBSTR(Params.v.strLanguage)
    End Function

    ''' <summary>
    ''' Handlers edit m_rp through its properties. The struct is returned by value, but its BSTR
    ''' pointers still belong to m_rp.
    ''' </summary>
    Private Function Callback_OnSetLanguage() As ResParamsWrp.PARAMS
        RaiseEvent OnSetLanguage(m_rp)
        Return m_rp.rp
    End Function

    Private Function Callback_OnTrialNotify() As Integer
        RaiseEvent OnTrialNotify()
        Return 0
    End Function

    ''' <summary>
    ''' Collects text from the OnReport handlers and copies it as a NUL-terminated ANSI string into
    ''' the native buffer lpszaBuff. With empty text nothing is written and the function returns the
    ''' Integer default, 0.
    ''' </summary>
    Private Function Callback_OnReport(lpszaBuff As IntPtr) As Integer
        Dim strOutBuff As String = ""
        RaiseEvent OnReport(strOutBuff)
        If Not String.IsNullOrEmpty(strOutBuff) Then
            Dim pcBuff As IntPtr = Nothing
            Try
                ' Length plus one covers the terminator that StringToHGlobalAnsi appends.
                Dim cBuff = strOutBuff.Length + 1
                Dim bBuff(cBuff) As Byte
                pcBuff = Marshal.StringToHGlobalAnsi(strOutBuff)
                Marshal.Copy(pcBuff, bBuff, 0, cBuff)
                ' Limits the copy to 1024 bytes: a 2000-char string gives cBuff 2001, which is cut
                ' to 1024 with byte 1023 set to 0, so 1023 chars and a terminator are written.
                If cBuff > 1024 Then
                    cBuff = 1024
                    bBuff(cBuff - 1) = 0
                End If
                ' Any exception during the copy is swallowed, and the Finally block still frees
                ' the temporary ANSI buffer.
                Marshal.Copy(bBuff, 0, lpszaBuff, cBuff)
            Catch ex As Exception
            Finally
                If pcBuff <> IntPtr.Zero Then
                    Marshal.FreeHGlobal(pcBuff)
                    pcBuff = IntPtr.Zero
                End If
            End Try
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Starts the ByRef GUID text as "" so that, with no handlers or no change, native code gets ""
    ''' instead of Nothing.
    ''' </summary>
    Private Function Callback_OnActivation(httpLink As String) As String
        Dim guidMsg As String = ""
        RaiseEvent OnActivation(httpLink, guidMsg)
        Return IIf(guidMsg Is Nothing, "", guidMsg)
    End Function

    ''' <summary>
    ''' nResult starts at 0 and each handler may overwrite it; the value left by the last handler
    ''' goes back to the native dialog.
    ''' </summary>
    Private Function Callback_OnDialogEvent(hwndDialog As IntPtr, nDialog As Integer, eEvent As Integer, wParam As IntPtr, lParam As IntPtr) As Integer
        Dim nResult As Integer = 0
        RaiseEvent OnDialogEvent(hwndDialog, nDialog, eEvent, wParam, lParam, nResult)
        Return nResult
    End Function

#End Region

End Class
