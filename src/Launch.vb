Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Threading
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExControls
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.common.BExCAControls.WR3
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.man
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.common.trace
Imports com.sap.bi.et.wad.WADMetadataGeneration
Imports com.sap.bi.et.wad.trace

''' <summary>
''' Main class
''' </summary>
Public Class Launch
    Private Shared mt As Thread
    Private Const cBW4WADALLOWED As String = "BW4_WAD_ALLOWED"
    ''' <summary>
    ''' Back-end flags use X for true; this is compared with the BEX_APPS_ACCESS property.
    ''' </summary>
    Private Const cBoolTrue As String = "X"
    Private Shared VersionTag As String = "AppVersion"

    Private Shared Sub AssureMDRecent()
        File.Delete(BExFileServices.ResolveFilename(Resources.TimeStampFile))
    End Sub

    ''' <summary>
    ''' Application entry point
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        Thread.CurrentThread.Name = "Main"

        Log.OpenTrace("WAD")


        Dim frmMain As WADfrmMainWindow
        Dim myAssembly As Assembly
        Dim myFileVersionInfo As FileVersionInfo

        myAssembly = Assembly.GetEntryAssembly

        myFileVersionInfo = Nothing
        If Not (myAssembly Is Nothing) Then
            ' Get information about the file of the entry assembly.
            ' to avoid possible exception: should never happen!
            myFileVersionInfo =
                FileVersionInfo.GetVersionInfo(myAssembly.Location)
        End If

        ' Read the version number of the entry assembly.
        Dim strRevision As String
        Try
            strRevision = myFileVersionInfo.FileVersion

        Catch ex As Exception

        End Try

        'For assert message popup developed by IS, set tool info first.
        BExAssertMessagePopup.Init("BEx Web Application Designer", BExTrace.GetTraceFileName, BExFileServices.GetTraceDir(), "WAD revision " & myFileVersionInfo.FileVersion)
        BExAssertMessagePopup.DisplayToolInfo = True ' display tool info for badge name link, so it will include tool info such as path, and version.
        ' register for exception handlers
        Handlers.RegisterUnhandledExceptionsHandlers()

        WADExtendedSettings.InitSettings()

        BExTrace.TrcApp.Level = PubSettings.AppSettings.TraceLevel

        'Show the details link with the trace 
        '(with advanced trace level) always in verbose
        If BExTrace.TrcApp.Level = Diagnostics.TraceLevel.Verbose Then
            ' The trace details link is offered only at the verbose trace level.
            BExAssertMessagePopup.DisplaySecondLink = True
        Else
            BExAssertMessagePopup.DisplaySecondLink = False
        End If

        ' Revision
        Log.Push(Log.Level.Info, "Info: Web Application Designer Start. Revision: " & myFileVersionInfo.FileVersion, Nothing)

        Try

            'Initialize communication stuff
            CommunicationFactory.PrepareWAD()

            Log.Push("$ Prepare launched")
            'Connect to backend (includes metadata update if required)
            If Environment.GetEnvironmentVariable("BEXWAD_NOLOGON") <> String.Empty OrElse BExRegistryServices.RegistryGet("WAD", "WorkDisconected", "NO") = "YES" Then
                ' Sign-in is skipped when BEXWAD_NOLOGON holds any non-empty value or the
                ' registry value WorkDisconected is YES. Otherwise a failed sign-in ends the
                ' process at once with End.
                SimulateConnection()
            ElseIf Not WADConnectionManager.AssureLoggedOn() Then
                'Connection failed
                End
            End If
            ' Reading the system name can throw, so a failure is logged as not connected and
            ' startup continues.
            Try
                If CommunicationFactory.Connected Then
                    Log.Push(Log.Level.Info, "Connected. System: " & CommunicationFactory.SAPConnection.BWSystem, Nothing)
                End If
            Catch ex As Exception

                Log.Push(Log.Level.Info, "Not Connected.", Nothing)
            End Try
            ' When the back end marks BEx app access with X and does not support BEXWAD, its
            ' access message is shown and the session is logged off before any window is
            ' created.
            If (CommunicationFactory.SAPConnection.CustomPropertyGet("BEX_APPS_ACCESS") = cBoolTrue) AndAlso (Not CommunicationFactory.SAPConnection.IsBExSupported("BEXWAD")) Then

                MsgBox(CommunicationFactory.SAPConnection.BExAccessTool)
                CommunicationFactory.LogOff()
                Exit Sub
            End If
            ' NotOperative stops startup, while the other two modes each set their own
            ' B4Handling flag. Any other value leaves both flags unset.
            Select Case CommunicationFactory.SAPConnection.B4HanaWadMode
                Case BExSAPConnection.B4HanaWadModeValues.NotOperative
                    Message.MsgBox(WADR3Text.WADText("X68", "Application will be terminated as it is not supported in B4H mode."), MsgBoxStyle.Critical, Nothing)
                    CommunicationFactory.LogOff()
                    Exit Sub
                Case BExSAPConnection.B4HanaWadModeValues.LimitedFunctionality
                    Message.MsgBox(WADR3Text.WADText("X69", "You are in B4HMode with limited functionality."), MsgBoxStyle.Information, Nothing)
                    B4Handling.B4HAllowedLimited = True
                Case BExSAPConnection.B4HanaWadModeValues.StandardFunctionality
                    B4Handling.B4HStandard = True
            End Select

            'Prepare the fit
            frmMain = New WADfrmMainWindow
            State.Initialize(frmMain)

            Log.Push("$ Prepare launched Logon")


            'Check Connection with server and get the metadata
            If (WADMetadataGeneration.WADMetadataGeneration.AssureMetadataExistingAndCurrent() = HostInterface.HostInterface.eReturnCode.WADC_STOP_APP) Then
                ' A WADC_STOP_APP result ends startup before the splash screen or the main
                ' window appears.
                Exit Sub
            End If

            'Splash screen must be shown after the checking of metadata
            If BExRegistryServices.RegistryGet("WAD", "NoSplashScreen", "NO") = "NO" Then
                BExSplashScreen.ShowSplashScreen(BExControls.BExApps.WorkAnalyserDIAlias, myFileVersionInfo, "")
            End If

            'Trace init
            BExTrace.GetTraceFileName()

            If PubSettings.AppSettings.CleanUpTrace Then BExFileServices.CleanUpTraceDirectory()

            If PubSettings.AppSettings.CleanUpScratch Then BExFileServices.CleanUpScratchDirectory()

            Log.Push("Post Init Settings")

        Catch ex As Exception
            ' Startup exceptions are traced; one before the main window exists escapes to the handlers.
            Log.Trace.Exception(ex, "startup")
            If frmMain Is Nothing Then Throw
        End Try

        'Execute App
        Try
            frmMain.Enabled = False
            frmMain.Show()
            frmMain.Enabled = True
            frmMain.WindowState = FormWindowState.Normal

            ' This repeats the check used when showing the splash screen, so it is hidden only
            ' if it was shown.
            If BExRegistryServices.RegistryGet("WAD", "NoSplashScreen", "NO") = "NO" Then
                BExSplashScreen.HideSplashScreen()
            End If

            Application.DoEvents()
            'sending event messages after need ==> always...

            While frmMain.Visible AndAlso (Not frmMain.AppTerminated)
                ' Application.Run is entered again whenever it returns while the main window
                ' is still visible and has not set AppTerminated. The loop ends only when the
                ' window is hidden or flags termination.
                Application.Run(frmMain)
            End While

            Log.Push("Program finished normally")
        Catch ex As Exception
            ' A failure in the main loop is logged, and Main then returns normally.
            Log.Push("Program aborted with exception: " & ex.ToString)
            Log.Push("Main Program Execution Loop failed")
        End Try
    End Sub

    Private Shared Function SimulateConnection() As BExSAPConnection
        CommunicationFactory.SAPConnection = New BExSAPConnection
        Return CommunicationFactory.SAPConnection
    End Function
End Class
