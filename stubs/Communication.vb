' Stand-in for the communication layer and, behind RSR_XLS_RFC.RSR_NET_INTERFACE, the backend
' server. Connect is the logon; the backend keeps its THEMES document in memory for the life of
' the process.

Public Class BExCommunicationEventArgs : Inherits EventArgs
End Class

Public Class SAPConnection
    Public ServerVersion As String
    ' The logged-on user's right to change themes, which GET_THEMES reports as AUTHORIZED "X".
    Public MayChangeThemes As Boolean
End Class

Public NotInheritable Class CommunicationFactory
    Public Shared Event MainConnectionChanged(ByVal iArgs As BExCommunicationEventArgs)
    Public Shared ReadOnly Property RSR_XLS_RFC As New RSR_XLS_RFC
    Public Shared Property SAPConnection As SAPConnection

    Public Shared ReadOnly Property Connected() As Boolean
        Get
            Return SAPConnection IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Logs on; each call is a new connection. By default the user may not change themes.
    ''' </summary>
    Public Shared Sub Connect(ByVal iServerVersion As String, Optional ByVal iMayChangeThemes As Boolean = False)
        SAPConnection = New SAPConnection With {.ServerVersion = iServerVersion, .MayChangeThemes = iMayChangeThemes}
        RaiseEvent MainConnectionChanged(New BExCommunicationEventArgs)
    End Sub
End Class

Public Class RSR_XLS_RFC
    Public Class BICS_PROV_T_MESSAGE
    End Class

    ' The THEMES document that SET_THEMES last kept; at first it holds no themes.
    Private Shared psThemes As String = "<THEMES/>"

    Public Sub RSR_NET_INTERFACE(ByVal iParameters As String, ByRef oReply As String, ByRef oData As Byte(), ByRef oMessages As BICS_PROV_T_MESSAGE)
        Dim p As Dictionary(Of String, String) = XElement.Parse(iParameters).<PARAMETER>.ToDictionary(Function(e) e.@NAME, Function(e) e.Value)
        Select Case p("APPLICATION") & " " & p("CMD")
            Case "THEMES GET_THEMES"
                Dim doc As XElement = XElement.Parse(psThemes)
                doc.SetElementValue("AUTHORIZED", If(CommunicationFactory.SAPConnection.MayChangeThemes, "X", Nothing))
                oReply = doc.ToString()
            Case "THEMES SET_THEMES"
                psThemes = p("THEMES")
            Case "SERVICES NAME_CHECK"
                Dim name As String = p("OBJNM")
                If name = "" Then
                    oReply = "The name is empty"
                ElseIf XElement.Parse(psThemes).Descendants("THEMENM").Any(Function(e) e.Value = name) Then
                    oReply = "The theme " & name & " already exists"
                Else
                    oReply = ""
                End If
            Case Else
                Throw New NotSupportedException(iParameters)
        End Select
    End Sub
End Class
