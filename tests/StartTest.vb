''' <summary>
''' Starts the site's start script with Mono tracing on the Global class and polls a missing URL
''' until it answers with something other than 502 or a minute passes. It then stops the site and
''' checks for a 404 and for traced entry into four application handlers.
''' </summary>
Public Class StartTest

    <Fact>
    Sub MissingPageRunsThroughGlobal()
        Dim info As New ProcessStartInfo(Path.GetFullPath("../../../../start")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Tracing prints the ENTER lines that the final assertions search for.
        info.Environment("MONO_ENV_OPTIONS") = "--trace=T:OpenMapWeb.Global"
        Dim site = Process.Start(info)
        Dim output = site.StandardOutput.ReadToEndAsync()
        Dim status As HttpStatusCode = 0
        Dim deadline = Date.Now.AddMinutes(1)
        ' A status of 0 means no response yet, and 502 means the site isn't ready, so both keep
        ' polling.
        Do While (status = 0 OrElse status = HttpStatusCode.BadGateway) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(500)
            Try
                status = CType(WebRequest.Create("http://127.0.0.1:8080/missing").GetResponse(), HttpWebResponse).StatusCode
            Catch ex As WebException When ex.Response IsNot Nothing
                status = CType(ex.Response, HttpWebResponse).StatusCode
            Catch ex As WebException
            End Try
        Loop
        Process.Start("kill", site.Id.ToString()).WaitForExit()
        site.WaitForExit()

        Assert.Equal(HttpStatusCode.NotFound, status)
        For Each handler In {"Application_Start", "Application_BeginRequest", "Application_AuthenticateRequest", "Application_Error"}
            Assert.Contains("ENTER: OpenMapWeb.Global:" & handler & " ", output.Result)
        Next
    End Sub

End Class
