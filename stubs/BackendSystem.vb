Option Strict On
Option Explicit On

' Stand-in for the back-end system and its logon, a server that can't be had here: a system is a text file
' of NAME=VALUE lines named by BEXWAD_SYSTEM; the logon is refused without that file or a SYSTEM in it.
Namespace Global.com.sap.bi.et.Communication
    Public Class BackendSystem
        Public Shared Function LogOn() As Dictionary(Of String, String)
            Dim strFile As String = Environment.GetEnvironmentVariable("BEXWAD_SYSTEM")
            If Not File.Exists(strFile) Then Return Nothing
            Dim dicSystem As New Dictionary(Of String, String)
            For Each strLine As String In File.ReadAllLines(strFile)
                Dim intPos As Integer = strLine.IndexOf("="c)
                If intPos > 0 Then dicSystem(strLine.Substring(0, intPos)) = strLine.Substring(intPos + 1)
            Next
            Return If(dicSystem.ContainsKey("SYSTEM"), dicSystem, Nothing)
        End Function
    End Class
End Namespace
