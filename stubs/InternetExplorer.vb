' Stand-in for Internet Explorer's COM automation object ("InternetExplorer.Application"), which
' TimeView.OpenWebSite creates with CreateObject. There is no COM and no browser here, so this
' class only writes the address it is asked to open to standard output.
<Runtime.InteropServices.ProgId("InternetExplorer.Application")> Public Class InternetExplorer

    Public Property Visible As Boolean

    Public Sub Navigate2(ByVal URL As Object)
        Console.WriteLine("Navigate2 " & CStr(URL))
    End Sub

End Class
