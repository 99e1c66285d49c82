''' <summary>
''' The program's shared state: the licence library's wrapper, the activation service's client and
''' the program's folder, which holds the proxy and licence files and the application to try.
''' </summary>
Module Globals

    Public mApplicationPath As String = My.Application.Info.DirectoryPath
    Public oProductActivation As New clsProductActivation
    Public oCA As New LiveCA.ControlActivation

    ''' <summary>
    ''' Hands the proxy held in oProductActivation to the service's client; a PortNumber of 0
    ''' means no proxy.
    ''' </summary>
    Public Sub SetupWebProxy(ByVal pCA As LiveCA.ControlActivation)
        If oProductActivation.PortNumber > 0 Then
            Dim proxy As New System.Net.WebProxy(oProductActivation.ProxyPort, oProductActivation.PortNumber)
            If oProductActivation.ProxyUsername <> "" Then
                proxy.Credentials = New System.Net.NetworkCredential(oProductActivation.ProxyUsername, oProductActivation.ProxyPassword)
            End If
            pCA.Proxy = proxy
        End If
    End Sub
End Module
