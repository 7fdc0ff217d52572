Option Strict On
Option Explicit On

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.trace
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.trace
Imports eReturnCode = com.sap.bi.et.wad.HostInterface.HostInterface.eReturnCode

Namespace Global.com.sap.bi.et.wad
    Public Class Message
        Public Shared Function MsgBox(strPrompt As String, eButtons As MsgBoxStyle, strTitle As String) As MsgBoxResult
            ' Logged before the modal box opens, so the trace shows the prompt while the box
            ' waits; the launch tests stop on this line.
            Log.Push("Message: " & strPrompt)
            Return Interaction.MsgBox(strPrompt, eButtons, strTitle)
        End Function
    End Class
End Namespace

Namespace Global.com.sap.bi.et.wad.trace
    Public Class Log
        Public Enum Level
            Info = TraceLevel.Info
        End Enum

        Public Shared Sub OpenTrace(strTool As String)
            BExTrace.OpenTrace(strTool)
        End Sub

        Public Shared Sub Push(strText As String)
            Push(Level.Info, strText, Nothing)
        End Sub

        Public Shared Sub Push(eLevel As Level, strText As String, objData As Object)
            ' Written only when the switch is at Info or Verbose (3 or 4, against Info = 3);
            ' objData, if given, follows after a space.
            If BExTrace.TrcApp.Level >= eLevel Then Write(strText & If(objData Is Nothing, "", " " & objData.ToString))
        End Sub

        Private Shared Sub Write(strText As String)
            Diagnostics.Trace.WriteLine(Now.ToString("HH:mm:ss.fff ") & strText)
        End Sub

        Public Class Trace
            Public Shared Sub Exception(ex As System.Exception, strWhere As String)
                ' Skips the level check, so exceptions are traced even when TrcApp is below Info.
                Write("Exception at " & strWhere & ": " & ex.ToString)
            End Sub
        End Class
    End Class
End Namespace

Namespace Global.com.sap.bi.et.wad.wadconst
    Public Class Resources
        Public Const TimeStampFile As String = "WADMetadata.tsp"
    End Class
End Namespace

Namespace Global.com.sap.bi.et.wad.HostInterface
    Public Class HostInterface
        Public Enum eReturnCode
            WADC_OK
            WADC_STOP_APP
        End Enum
    End Class
End Namespace

Namespace Global.com.sap.bi.et.wad.WADMetadataGeneration
    Public Class WADMetadataGeneration
        Public Shared Function AssureMetadataExistingAndCurrent() As eReturnCode
            Dim strStampFile As String = BExFileServices.ResolveFilename(wadconst.Resources.TimeStampFile)
            ' Read before the connection check; without a connection this is the empty default and
            ' goes unused.
            Dim strStamp As String = CommunicationFactory.SAPConnection.CustomPropertyGet("METADATA_TIMESTAMP")
            If Not CommunicationFactory.Connected Then
                ' When offline, an existing stamp file stands for metadata from an earlier logon,
                ' and that metadata is reused as it is.
                If File.Exists(strStampFile) Then Return eReturnCode.WADC_OK
                Log.Push("No metadata")
                Return eReturnCode.WADC_STOP_APP
            End If
            If Not File.Exists(strStampFile) OrElse File.ReadAllText(strStampFile) <> strStamp Then
                Log.Push("$ Generating metadata")
                ' The XML next to the stamp file is written first and the stamp last, so if the
                ' XML write throws, the old stamp stays and the next start regenerates.
                File.WriteAllText(Path.ChangeExtension(strStampFile, ".xml"), CommunicationFactory.SAPConnection.CustomPropertyGet("METADATA"))
                File.WriteAllText(strStampFile, strStamp)
            End If
            Return eReturnCode.WADC_OK
        End Function
    End Class
End Namespace

Namespace Global.com.sap.bi.et.wad.man
    Public Class WADfrmMainWindow
        Inherits Form
        Public AppTerminated As Boolean

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' Set before the base raises FormClosed, so handlers can already read it.
            AppTerminated = True
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class State
        Public Shared MainWindow As WADfrmMainWindow

        Public Shared Sub Initialize(frmMain As WADfrmMainWindow)
            MainWindow = frmMain
        End Sub
    End Class

    Public Class WADConnectionManager
        Public Shared Function AssureLoggedOn() As Boolean
            ' Each call replaces the properties with a fresh logon; a refused logon leaves
            ' Nothing, so Connected reports False.
            CommunicationFactory.SAPConnection.mdicSystem = BackendSystem.LogOn()
            Return CommunicationFactory.Connected
        End Function
    End Class

    Public Class WADExtendedSettings
        Public Shared Sub InitSettings()
            With common.appl.PubSettings.AppSettings
                ' Parsed by TraceLevel name or number, such as Warning; any other text falls back
                ' to Info.
                If Not [Enum].TryParse(BExRegistryServices.RegistryGet("WAD", "TraceLevel", "Info"), .TraceLevel) Then .TraceLevel = TraceLevel.Info
                ' Only the exact text YES turns cleanup on; yes or a missing value leaves it off.
                .CleanUpTrace = BExRegistryServices.RegistryGet("WAD", "CleanUpTrace", "NO") = "YES"
                .CleanUpScratch = BExRegistryServices.RegistryGet("WAD", "CleanUpScratch", "NO") = "YES"
            End With
        End Sub
    End Class

    Public Class B4Handling
        Public Shared B4HAllowedLimited As Boolean
        Public Shared B4HStandard As Boolean
    End Class
End Namespace
