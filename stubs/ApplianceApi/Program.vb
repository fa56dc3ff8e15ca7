' Stand-in for the storage appliance's REST API v4, not the appliance itself.
' It serves GET /api/v4/<endpoint> over HTTPS on loopback with a self-signed certificate made at start,
' answering with that endpoint's member of a state file shaped like stubs/appliance.json, read on each request.
' Arguments as the plugin takes them: port=… state=… username=… password=…
Module Program

    Sub Main(args As String())
        Dim settings = args.Select(Function(a) a.Split("="c, 2)).ToDictionary(Function(p) p(0).ToLowerInvariant(), Function(p) p(1))
        Dim port = Integer.Parse(settings("port"))
        Dim stateFile = settings("state")
        Dim expectedAuth = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes($"{settings("username")}:{settings("password")}"))

        Dim certificate As X509Certificate2
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            certificate = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))
        End Using

        Dim builder = WebApplication.CreateBuilder()
        builder.Logging.ClearProviders()
        builder.WebHost.ConfigureKestrel(Sub(o) o.ListenLocalhost(port, Sub(l) l.UseHttps(certificate)))
        Dim app = builder.Build()

        app.MapGet("/api/v4/{**endpoint}",
            Function(context As HttpContext, endpoint As String) As IResult
                If context.Request.Headers.Authorization.ToString() <> expectedAuth Then Return Results.Unauthorized()
                Dim body = JsonNode.Parse(IO.File.ReadAllText(stateFile))(endpoint)
                If body Is Nothing Then Return Results.NotFound()
                Return Results.Text(body.ToJsonString(), "application/json")
            End Function)

        app.Start()
        Console.WriteLine($"Listening on https://localhost:{port}/api/v4")
        app.WaitForShutdown()
    End Sub

End Module
