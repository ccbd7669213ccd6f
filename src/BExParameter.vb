''' <summary>
''' The parameter string of an RSR_NET_INTERFACE call: a PARAMETER element for each entry, in
''' the order added, its name in the attribute NAME and its value escaped as the element's text.
''' </summary>
Public Class BExParameter
    Private pParameters As XElement = <PARAMETERS/>

    Public Sub Add(ByVal iName As String, ByVal iValue As String)
        pParameters.Add(<PARAMETER NAME=<%= iName %>><%= iValue %></PARAMETER>)
    End Sub

    Public Overrides Function ToString() As String
        Return pParameters.ToString(SaveOptions.DisableFormatting)
    End Function
End Class
