Option Strict On
Option Explicit On

Namespace Global.com.sap.bi.et.Communication
    Public Class CommunicationFactory
        Public Shared SAPConnection As BExSAPConnection

        Public Shared Sub PrepareWAD()
            SAPConnection = New BExSAPConnection
        End Sub

        Public Shared Function Connected() As Boolean
            ' Being logged on means holding a property dictionary; SAPConnection must already
            ' exist, so PrepareWAD comes first.
            Return SAPConnection.mdicSystem IsNot Nothing
        End Function

        Public Shared Sub LogOff()
            ' From here on, every CustomPropertyGet returns its default.
            SAPConnection.mdicSystem = Nothing
        End Sub
    End Class

    Public Class BExSAPConnection
        Public Enum B4HanaWadModeValues
            NotOperative = 1
            LimitedFunctionality
            StandardFunctionality
        End Enum

        Public mdicSystem As Dictionary(Of String, String)

        Public Function CustomPropertyGet(strName As String, Optional strDefault As String = "") As String
            ' A missing dictionary and a missing key both give strDefault rather than an error.
            If mdicSystem Is Nothing OrElse Not mdicSystem.ContainsKey(strName) Then Return strDefault
            Return mdicSystem(strName)
        End Function

        Public Function BWSystem() As String
            Return CustomPropertyGet("SYSTEM")
        End Function

        Public Function BExAccessTool() As String
            Return CustomPropertyGet("BEX_ACCESS_TOOL")
        End Function

        Public Function IsBExSupported(strTool As String) As Boolean
            ' Exact, case-sensitive match against the comma-separated list; for example, X,BEXWAD
            ' supports BEXWAD but not bexwad.
            Return CustomPropertyGet("BEX_SUPPORTED").Split(","c).Contains(strTool)
        End Function

        Public Function B4HanaWadMode() As B4HanaWadModeValues
            Dim eMode As B4HanaWadModeValues
            ' TryParse accepts member names or numbers. On failure eMode keeps 0, which is no
            ' named member, since NotOperative starts at 1.
            [Enum].TryParse(CustomPropertyGet("B4H_WAD_MODE"), eMode)
            Return eMode
        End Function
    End Class
End Namespace
