Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports JaldaRel.Licensing.Wrapper
Imports Xunit

''' <summary>
''' The licensing wrapper (001) over the licence library's stand-in, which always refuses.
''' </summary>
Public Class LicensingWrapperTests
    ''' <summary>
    ''' Return codes the wrapper gives: refused activation, a dialog or link not shown, and a
    ''' message or archive that was not logged.
    ''' </summary>
    Private Const NotActivated As Integer = -1
    Private Const NotShown As Integer = -2
    Private Const NoLog As Integer = -3

    Private Shared Function NewLicence() As CLib4TeamEx
        ' The wrapper reads its parameters from the test assembly's own file version data; "Short"
        ' and "Co" become the internal name and P602.
        Return New CLib4TeamEx(Assembly.GetExecutingAssembly().Location, "Short", "Co")
    End Function

    <Fact>
    Public Sub ParametersComeFromTheVersionDataAndTheStateIsRefused()
        Dim lic = NewLicence()
        Dim p = lic.Params
        Assert.Equal("Test Company", p.v.strCompanyName)
        Assert.Equal("Test Product", p.v.strProductName)
        Assert.Equal("Short", p.v.strInternalName)
        Assert.Equal("Co", p.P602)
        Assert.Equal("Tests of the licensing wrapper", p.v.strComments)
        Assert.Equal(14, p.v.nTrialPeriod)
        ' The application path is the assembly's folder and keeps its trailing backslash.
        Assert.True(p.v.strAppPath.EndsWith("\"))
        Assert.True(p.v.nSize > 0)

        ' Nothing arguments leave their slot unset, so it reads back as "": 2, 5, Nothing, 7 and
        ' Nothing land in P605, P606, P607, P611 and P612.
        p.SetMinMaxVer(2, 5, Nothing, 7, Nothing)
        Assert.Equal("2", p.P605)
        Assert.Equal("5", p.P606)
        Assert.Equal("", p.P607)
        Assert.Equal("7", p.P611)
        Assert.Equal("", p.P612)

        ' The size is written to unmanaged memory behind pWelcomeScrSize and read back with
        ' PtrToStructure; it is larger than requested and centred in the 1000-wide area, so an nCx
        ' of 420 gives an nX of 290.
        p.SetWelcomeScrRect(400, 300, New System.Drawing.Rectangle(0, 0, 1000, 800))
        Assert.NotEqual(IntPtr.Zero, p.v.pWelcomeScrSize)
        Dim size = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(p.v.pWelcomeScrSize, GetType(WelcomeScrSize)), WelcomeScrSize)
        Assert.True(size.nCx > 400 AndAlso size.nCy > 300)
        Assert.Equal(CInt((1000 - size.nCx) / 2), size.nX)

        ' In the refused state the counters are zero, the ID and URL are empty and the install
        ' date is OLE automation date zero.
        Assert.Equal(0, lic.GetWorkingMode())
        Assert.Equal(0, lic.GetRest())
        Assert.Equal(0, lic.GetFreeRestDays())
        Assert.Equal("", lic.GetInstallID())
        Assert.Equal(DateTime.FromOADate(0), lic.GetInstallDate())
        Assert.Equal("", lic.GetActivationURL("order-1"))
    End Sub

    <Fact>
    Public Sub UnsetAndBadParameterTextsFollowTheMarker()
        Dim p = NewLicence().Params
        p.P605 = "12"
        Assert.Equal("12", p.P605)
        p.P605 = ""
        Assert.Equal("", p.P605)
        ' The value 2147483647 reads back as unset, the same as an empty string.
        p.P607 = "2147483647"
        Assert.Equal("", p.P607)
        p.P611 = "3"
        ' Text that is not a number throws FormatException and leaves the earlier "3" in place.
        Assert.Throws(Of FormatException)(Sub() p.P611 = "three")
        Assert.Equal("3", p.P611)
        p.P601 = Nothing
        Assert.Equal("", p.P601)
    End Sub

    <Fact>
    Public Sub ActivationIsRefused()
        Dim lic = NewLicence()
        ' Every activation path, with or without a server response or code, returns NotActivated.
        Assert.Equal(NotActivated, lic.Activate())
        Assert.Equal(NotActivated, lic.Activate("server response"))
        Assert.Equal(NotActivated, lic.AutoActivate("CODE-1"))
        Assert.Equal(NotActivated, lic.Deactivate(DeactivationMode.remote))
        Assert.Equal(NotActivated, lic.InitComplete())
    End Sub

    <Fact>
    Public Sub DialogsAndLinksAreNotShown()
        Dim lic = NewLicence()
        Assert.Equal(NotShown, lic.ShowAbout())
        ' The welcome screen result is converted with CInt before comparing, because its return
        ' type is not Integer.
        Assert.Equal(NotShown, CInt(lic.ShowWelcomeScreen(True, False)))
        Assert.Equal(NotShown, lic.ShowTrialOver())
        Assert.Equal(NotShown, lic.ShowLimits("Caption", "Body"))
        Assert.Equal(NotShown, lic.ShowCustomHTMLDialog())
        Assert.Equal(NotShown, lic.ShowContextHelp("topic"))
        Assert.Equal(NotShown, lic.BuyOnline())
        Assert.Equal(NotShown, lic.GoToSupport())
        Assert.Equal(NotShown, lic.CheckForUpdates())
        Assert.Equal(NotShown, lic.ReportProblem())
        Assert.Equal(NotShown, lic.VBReportProblem())
        Assert.Equal(NotShown, lic.AddAboutMenu(Nothing))
    End Sub

    <Fact>
    Public Sub TheLogIsWrittenAndPacked()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim logFile = Path.Combine(dir, "lib.log")
        Dim lic = NewLicence()
        ' The log is created at the average level, so Min and Average messages are written as
        ' "TYPE #n [number] code: text", where n is LogMsgEx's last argument and 0 for LogMsg; a
        ' Full-level message is above that level and returns NoLog.
        Assert.Equal(0, CInt(lic.CreateLog(False, logFile, "Comp", "1.2", eLogLevel.loglAverage)))
        Assert.Equal(0, lic.LogMsg("first", 5, "Start", ELogType.logtWarn, eLogLevel.loglMin))
        Assert.Equal(0, lic.LogMsgEx("second", 6, "Run", ELogType.logtErr, eLogLevel.loglAverage, 2))
        Assert.Equal(NoLog, lic.LogMsg("too detailed", 0, "Run", ELogType.logtInfo, eLogLevel.loglFull))
        Dim text = File.ReadAllText(logFile)
        Assert.Contains("Comp 1.2", text)
        Assert.Contains("WARN #0 [5] Start: first", text)
        Assert.Contains("ERROR #2 [6] Run: second", text)
        Assert.DoesNotContain("too detailed", text)

        ' The second file in the same folder shows that CompressLogs packs every file the mask
        ' matches, not only the wrapper's own log.
        File.WriteAllText(Path.Combine(dir, "other.txt"), "other log")
        Dim packed As String = Nothing
        Dim mask As New CLib4TeamEx.FileSearchMask With {.sDir = dir & "/", .sNameExtMask = "*"}
        ' packed receives the path of a gzip archive, and its decompressed text holds both files.
        Assert.Equal(0, lic.CompressLogs(packed, False, {mask}))
        Using gz As New GZipStream(File.OpenRead(packed), CompressionMode.Decompress), reader As New StreamReader(gz)
            Dim all = reader.ReadToEnd()
            Assert.Contains("second", all)
            Assert.Contains("other log", all)
        End Using
        Dim first = packed
        ' A mask that matches no file returns NoLog and resets packed to "", and the earlier
        ' archive stays on disk even when True is passed.
        Assert.Equal(NoLog, lic.CompressLogs(packed, True, {New CLib4TeamEx.FileSearchMask With {.sDir = dir, .sNameExtMask = "*.none"}}))
        Assert.Equal("", packed)
        Assert.True(File.Exists(first))
    End Sub
End Class
