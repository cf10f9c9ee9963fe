''' <summary>
''' Serves a copy of example/, with Host.aspx and this assembly added, through the start command on
''' its own loopback port, and talks to it as a browser does.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Private Const Port As String = "18080"
    Private Const Address As String = "http://127.0.0.1:" & Port & "/"
    Public ReadOnly Site As String = Path.Combine(Path.GetTempPath(), "ezzipcode-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim root As String = Path.GetFullPath(Path.Combine(here, "../../../.."))
        FileIO.FileSystem.CopyDirectory(Path.Combine(root, "example"), Site)
        FileIO.FileSystem.CopyFile(Path.Combine(here, "Host.aspx"), Path.Combine(Site, "Host.aspx"))
        FileIO.FileSystem.CopyFile(GetType(SiteFixture).Assembly.Location, Path.Combine(Site, "bin/EzZipCode.Tests.dll"), True)
        server = Process.Start("bash", """" & Path.Combine(root, "start") & """ " & Port & " """ & Site & """")
        Dim deadline As Date = Date.Now.AddMinutes(3)
        Do
            Try
                Fetch("Default.aspx")
                Exit Do
            Catch ex As WebException When Date.Now < deadline
                Threading.Thread.Sleep(1000)
            End Try
        Loop
    End Sub

    Public Function Fetch(ByVal page As String) As String
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString(Address & page)
        End Using
    End Function

    ''' <summary>Posts the page back as its __doPostBack(control, argument) does, with its hidden fields and the given name=value fields.</summary>
    Public Function Post(ByVal page As String, ByVal argument As String, ByVal ParamArray fields() As String) As String
        Dim body As String = "__EVENTTARGET=Zip&__EVENTARGUMENT=" & argument
        Dim hidden As Match
        For Each hidden In Regex.Matches(Fetch(page), "type=""hidden"" name=""(__(?!EVENTTARGET|EVENTARGUMENT)\w+)"" id=""\w+"" value=""([^""]*)""")
            body &= "&" & hidden.Groups(1).Value & "=" & Uri.EscapeDataString(hidden.Groups(2).Value)
        Next
        For Each field As String In fields
            Dim pair() As String = field.Split("="c)
            body &= "&" & pair(0) & "=" & Uri.EscapeDataString(pair(1))
        Next
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return client.UploadString(Address & page, body)
        End Using
    End Function

    ''' <summary>The value that the form shows in the input or textarea of that name, Nothing when it has none.</summary>
    Public Shared Function Field(ByVal html As String, ByVal name As String) As String
        Dim found As Match = Regex.Match(html, "name=""" & name & """(?: value=""([^""]*)"">|>([^<]*)</TEXTAREA>)")
        If Not found.Success Then Return Nothing
        Return WebUtility.HtmlDecode(found.Groups(1).Value & found.Groups(2).Value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", server.Id.ToString()).WaitForExit()
        server.WaitForExit(30000)
        Directory.Delete(Site, True)
    End Sub
End Class
