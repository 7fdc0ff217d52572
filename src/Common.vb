Option Strict On
Option Explicit On

Namespace Global.com.sap.bi.et.common
    Public Class BExFileServices
        ''' <summary>
        ''' Builds a path inside the BEx folder under the user's application-data folder. That
        ''' folder is created first, so callers can write to the result at once; for example,
        ''' "Trace" becomes ApplicationData\BEx\Trace. The named entry itself is not created here.
        ''' </summary>
        Public Shared Function ResolveFilename(strName As String) As String
            Return Path.Combine(Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BEx")).FullName, strName)
        End Function

        Public Shared Function GetTraceDir() As String
            Return Directory.CreateDirectory(ResolveFilename("Trace")).FullName
        End Function

        Public Shared Sub CleanUpTraceDirectory()
            For Each strFile As String In Directory.GetFiles(GetTraceDir())
                ' Deletes every file in the trace folder except the current run's trace.
                ' GetTraceFileName returns that name only after BExTrace.OpenTrace has run; before
                ' that it is Nothing, and all files are deleted.
                If strFile <> trace.BExTrace.GetTraceFileName Then File.Delete(strFile)
            Next
        End Sub

        Public Shared Sub CleanUpScratchDirectory()
            ' Creates the Scratch folder if it is missing, then deletes its files; subfolders are
            ' left in place.
            Array.ForEach(Directory.GetFiles(Directory.CreateDirectory(ResolveFilename("Scratch")).FullName), AddressOf File.Delete)
        End Sub
    End Class

    Public Class BExRegistryServices
        Public Shared Function RegistryGet(strSection As String, strName As String, strDefault As String) As String
            ' Registry.GetValue returns Nothing when the key under HKEY_CURRENT_USER\Software\BEx
            ' is missing, and strDefault when only the value is missing, so the If yields
            ' strDefault in both cases.
            Return If(CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\BEx\" & strSection, strName, strDefault)), strDefault)
        End Function
    End Class
End Namespace

Namespace Global.com.sap.bi.et.common.trace
    Public Class BExTrace
        Public Shared TrcApp As New TraceSwitch("TrcApp", "")
        Private Shared mstrTraceFile As String

        Public Shared Sub OpenTrace(strTool As String)
            ' Each call starts a new file named from the tool and the start time to the second,
            ' and AppendText creates it if it is absent.
            mstrTraceFile = Path.Combine(BExFileServices.GetTraceDir(), strTool & Now.ToString("_yyyyMMdd_HHmmss") & ".trc")
            Diagnostics.Trace.Listeners.Add(New TextWriterTraceListener(File.AppendText(mstrTraceFile)))
            ' AutoFlush puts each line on disk at once, so the file can be read while the process
            ' is still running.
            Diagnostics.Trace.AutoFlush = True
        End Sub

        Public Shared Function GetTraceFileName() As String
            Return mstrTraceFile
        End Function
    End Class
End Namespace

Namespace Global.com.sap.bi.et.common.appl
    Public Class PubSettings
        ''' <summary>
        ''' One shared instance, filled by WADExtendedSettings.InitSettings and read elsewhere.
        ''' </summary>
        Public Shared AppSettings As New PubSettings
        Public TraceLevel As TraceLevel
        Public CleanUpTrace As Boolean
        Public CleanUpScratch As Boolean
    End Class

    Public Class Handlers
        Public Shared Sub RegisterUnhandledExceptionsHandlers()
            ' ThreadException catches exceptions on the Windows Forms UI thread and
            ' UnhandledException catches those on other threads; both go to the trace first and
            ' then to the popup.
            AddHandler Application.ThreadException, Sub(sender, e) Report(e.Exception)
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e) Report(CType(e.ExceptionObject, Exception))
        End Sub

        Private Shared Sub Report(ex As Exception)
            Diagnostics.Trace.WriteLine("Unhandled exception: " & ex.ToString)
            BExMsg.BExAssertMessagePopup.Show(ex)
        End Sub
    End Class
End Namespace

Namespace Global.com.sap.bi.et.common.BExMsg
    Public Class BExAssertMessagePopup
        Public Shared DisplayToolInfo As Boolean
        Public Shared DisplaySecondLink As Boolean
        Private Shared mstrTool, mstrTraceFile, mstrToolInfo As String

        Public Shared Sub Init(strTool As String, strTraceFile As String, strTraceDir As String, strToolInfo As String)
            mstrTool = strTool
            mstrTraceFile = strTraceFile
            mstrToolInfo = strToolInfo
        End Sub

        Public Shared Sub Show(ex As Exception)
            Dim strText As String = ex.Message
            ' With both flags set, the text is the message, a blank line, the tool info, the
            ' executable path, and then "Trace:" with the file given to Init.
            If DisplayToolInfo Then strText &= vbLf & vbLf & mstrToolInfo & vbLf & Application.ExecutablePath
            If DisplaySecondLink Then strText &= vbLf & "Trace: " & mstrTraceFile
            MessageBox.Show(strText, mstrTool, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub
    End Class
End Namespace

Namespace Global.com.sap.bi.et.common.BExControls
    Public Enum BExApps
        WorkAnalyserDIAlias
    End Enum

    Public Class BExSplashScreen
        Private Shared mfrmSplash As Form

        Public Shared Sub ShowSplashScreen(eApp As BExApps, objVersion As FileVersionInfo, strText As String)
            mfrmSplash = New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.CenterScreen, .TopMost = True}
            mfrmSplash.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter,
                .Text = objVersion.ProductName & vbLf & "Version " & objVersion.FileVersion & vbLf & strText})
            mfrmSplash.Show()
            ' DoEvents lets the form paint before the caller goes on with blocking start-up work.
            Application.DoEvents()
        End Sub

        Public Shared Sub HideSplashScreen()
            ' Needs a prior ShowSplashScreen, because mfrmSplash is Nothing until then.
            mfrmSplash.Close()
        End Sub
    End Class
End Namespace

Namespace Global.com.sap.bi.et.common.BExCAControls.WR3
    Public Class WADR3Text
        Public Shared Function WADText(strId As String, strDefault As String) As String
            ' Reads TEXT_ plus the id from the connection properties; for example, id X68 reads
            ' TEXT_X68. Needs CommunicationFactory.PrepareWAD first, because SAPConnection is
            ' Nothing before that.
            Return Communication.CommunicationFactory.SAPConnection.CustomPropertyGet("TEXT_" & strId, strDefault)
        End Function
    End Class
End Namespace
