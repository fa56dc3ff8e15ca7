Public Class PluginTests

    <Fact>
    Sub InfoPrintsItsTextAndExitsZero()
        Dim version = Run("version")
        Assert.Equal(0, version.Code)
        Assert.Contains("check_jovian - Revision:", version.Output)

        Dim usage = Run("usage")
        Assert.Equal(0, usage.Code)
        Assert.Contains("check_jovian hostname=<hostname> username=<username> password=<password>", usage.Output)

        Dim help = Run("help")
        Assert.Equal(0, help.Code)
        Assert.Contains("usedWarn    - Warning threshold for pool space usage in % (default=90)", help.Output)
    End Sub

    <Fact>
    Sub HealthyApplianceFromTestfileIsOk()
        Dim appliance = State()
        Dim pool = appliance("pools")("data")(0)
        ' The OK-line values are derived from the fixture rather than written in, so the test
        ' follows edits to appliance.json; the percentage is rounded to a whole number as the perf
        ' data shows it.
        Dim usedPercent = Math.Round((pool.Value(Of Long)("size") - pool.Value(Of Long)("available")) * 100 / pool.Value(Of Long)("size"))
        ' Only disks whose origin is local count toward the physical disk totals.
        Dim localDisks = appliance("disks")("data").Count(Function(d) d.Value(Of String)("origin") = "local")
        Dim vDevDisks = pool("vdevs")(0)("disks").Count()

        Dim result = Check(appliance)

        Assert.Equal(0, result.Code)
        ' Splitting on CRLF means the plugin's output is expected to use CRLF line ends on every
        ' platform.
        Dim lines = result.Output.Split(vbCrLf)
        ' The perf data after the pipe has the form 'name'=value%;warn;crit;min;max, here with the
        ' default thresholds 90 and 95.
        Assert.Equal($"OK: JovianDSS System: [healthy] - Disks: [healthy] - Pools: [healthy] - vDevs: [healthy] | '{pool("name")}'={usedPercent}%;90;95;0;100", lines(0).TrimEnd())
        Assert.Equal("<<System>> storage01, Version: 1.0 up30, S/N: SN-0001, BootMedium: [healthy]", lines(1))
        Assert.Equal($"<<Phy. Disks>> Total: {localDisks} - SMART OK: {localDisks} - Fail: 0", lines(2))
        ' StartsWith allows more text after Free, but the sizes are literal, so they must change
        ' along with the pool's size and available fields.
        Assert.StartsWith($"<<Pool>> {pool("name")} [ONLINE] Total: 931.3 GB - Used: 558.8 GB ({usedPercent} %) - Free: 372.5 GB", lines(3))
        Assert.Equal($" >> vDev: mirror-0 [ONLINE] - Type: mirror - Phy. Disks: {vDevDisks} ({vDevDisks}/0)", lines(4).TrimEnd())
    End Sub

    <Fact>
    Sub PoolSpaceThresholdsRaiseWarningAndCritical()
        ' The fixture pool is 60 % used, so a warning threshold of 50 with the default critical of
        ' 95 gives WARNING and exit 1. Single asterisks mark the value, and the pool column turns
        ' to fault.
        Dim warning = Check(State(), "usedwarn=50")
        Assert.Equal(1, warning.Code)
        Assert.StartsWith("WARNING:", warning.Output)
        Assert.Contains("'pool-1'=60%;50;95;0;100", warning.Output)
        Assert.Contains("(*60 %*)", warning.Output)
        Assert.Contains("Pools: [fault]", warning.Output)

        ' A critical threshold of 55 puts 60 % past both limits; critical wins, giving exit 2 and
        ' double asterisks.
        Dim critical = Check(State(), "usedwarn=40", "usedcrit=55")
        Assert.Equal(2, critical.Code)
        Assert.StartsWith("CRITICAL:", critical.Output)
        Assert.Contains("'pool-1'=60%;40;55;0;100", critical.Output)
        Assert.Contains("(**60 %**)", critical.Output)
    End Sub

    <Fact>
    Sub HealthRulesMarkFaults()
        ' A vDev fault alone is critical.
        Dim appliance = State()
        appliance("pools")("data")(0)("vdevs")(0)("health") = "DEGRADED"
        Dim vDevFault = Check(appliance)
        Assert.Equal(2, vDevFault.Code)
        Assert.Contains(" >> vDev: mirror-0 [**DEGRADED**]", vDevFault.Output)
        ' The pool's own health stays healthy here, so the pool and vDev columns are judged
        ' separately.
        Assert.Contains("Pools: [healthy] - vDevs: [fault]", vDevFault.Output)

        ' So is a pool fault alone.
        appliance = State()
        appliance("pools")("data")(0)("health") = "DEGRADED"
        Dim poolFault = Check(appliance)
        Assert.Equal(2, poolFault.Code)
        Assert.Contains("<<Pool>> pool-1 [**DEGRADED**]", poolFault.Output)
        Assert.Contains("Pools: [fault] - vDevs: [healthy]", poolFault.Output)

        ' A boot medium fault alone is critical.
        appliance = State()
        appliance("system/boot-medium")("data")("state") = "degraded"
        Dim bootFault = Check(appliance)
        Assert.Equal(2, bootFault.Code)
        ' A boot medium fault shows under System and leaves the Disks column healthy.
        Assert.Contains("System: [fault] - Disks: [healthy]", bootFault.Output)
        Assert.Contains("BootMedium: [**degraded**]", bootFault.Output)

        ' So is a failed SMART test of a local disk; the remote disk's SMART is not counted. A disk in the vDev is marked.
        appliance = State()
        appliance("pools")("data")(0)("vdevs")(0)("disks")(1)("health") = "FAULTED"
        appliance("disks/smart")("data")(0)("smart_test_passed") = False
        ' With two local disks, failing entries 0 and 2 leaves only one counted failure, so entry
        ' 2 is the remote disk.
        appliance("disks/smart")("data")(2)("smart_test_passed") = False
        Dim marked = Check(appliance)
        Assert.Equal(2, marked.Code)
        Assert.Contains("System: [healthy] - Disks: [fault]", marked.Output)
        Assert.Contains("<<Phy. Disks>> Total: 2 - SMART OK: 1 - Fail: 1", marked.Output)
        ' The FAULTED disk inside the vDev is counted in the vDev's own tally, with the failure
        ' count emphasised.
        Assert.Contains("Phy. Disks: 2 (OK: 1 - **Fail: 1**)", marked.Output)
    End Sub

    <Fact>
    Sub ClusterNodeShowsNodesAndResources()
        Dim appliance = State()
        Dim resources = CType(appliance("cluster/resources")("data"), JArray)
        ' A started resource on node-b shows a remote owner next to the fixture's local one, and
        ' the cluster stays healthy.
        resources.Add(New JObject From {{"name", "pool-2-ha"}, {"node_id", "node-b"}, {"status", "started"}, {"managed", True}})

        Dim healthy = Check(appliance, "clusternode")
        Assert.Equal(0, healthy.Code)
        Assert.Contains("Cluster: [healthy]", healthy.Output)
        Assert.Contains("<<Cluster>> Node: storage01 [online] - Node: storage02 [online]", healthy.Output)
        Assert.Contains(" >> Resource: pool-1-ha, Owner: [local] - Status: [started]", healthy.Output)
        Assert.Contains(" >> Resource: pool-2-ha, Owner: [remote] - Status: [started]", healthy.Output)
        ' Without the clusternode flag, the cluster section is not printed at all.
        Assert.DoesNotContain("<<Cluster>>", Check(appliance).Output)

        ' Node entry 1 is storage02; taking it offline is enough to make the check critical.
        appliance("cluster/nodes")("data")(1)("status") = "offline"
        Dim nodeDown = Check(appliance, "clusternode")
        Assert.Equal(2, nodeDown.Code)
        Assert.Contains("Cluster: [fault]", nodeDown.Output)
        Assert.Contains("Node: storage02 [**offline**]", nodeDown.Output)

        appliance = State()
        ' Starting from a fresh state keeps the offline node out, so the stopped resource alone
        ' causes the fault.
        appliance("cluster/resources")("data")(0)("status") = "stopped"
        Dim stopped = Check(appliance, "clusternode")
        Assert.Equal(2, stopped.Code)
        Assert.Contains("Cluster: [fault]", stopped.Output)
        Assert.Contains("Status: [**stopped**]", stopped.Output)
    End Sub

    <Fact>
    Sub ErrorsEndUnknown()
        ' Every failure path below ends UNKNOWN with exit 3, starting with an unrecognised
        ' parameter name.
        Dim unknownParameter = Check(State(), "colour=blue")
        Assert.Equal(3, unknownParameter.Code)
        Assert.Contains("Unknown cli parameter 'colour'", unknownParameter.Output)

        ' The password is left out to trip the mandatory-parameter check.
        Dim missing = Run("hostname=appliance", "username=admin", "testfile=" & Save(State().ToString()))
        Assert.Equal(3, missing.Code)
        Assert.Contains("Mandatory parameters are missing", missing.Output)

        Dim noFile = Run("hostname=appliance", "username=admin", "password=secret", "testfile=" & Path.Combine(Root, "no-such-file.json"))
        Assert.Equal(3, noFile.Code)
        Assert.Contains("Error calling JSON test output", noFile.Output)

        Dim invalid = Run("hostname=appliance", "username=admin", "password=secret", "testfile=" & Save("{""product"": "))
        Assert.Equal(3, invalid.Code)
        Assert.Contains("Invalid JSON returned", invalid.Output)

        Dim appliance = State()
        ' An error member on an endpoint's entry makes the plugin report the API error instead of
        ' checking.
        appliance("disks")("error") = New JObject From {{"class", "DiskError"}, {"message", "disk list unavailable"}, {"url", "/api/v4/disks"}}
        Dim apiError = Check(appliance)
        Assert.Equal(3, apiError.Code)
        Assert.StartsWith("UNKNOWN: JovianDSS API error response! Class: DiskError - Message: disk list unavailable - URL: /api/v4/disks", apiError.Output)
    End Sub

    <Fact>
    Sub DebugPrintsArgumentsAndJsonButNoPassword()
        Dim result = Check(State(), "debug")
        Assert.Equal(0, result.Code)
        Assert.Contains("=== BEGIN COMMANDLINE ARGS ===", result.Output)
        ' The debug dump masks the password, and no other part of the output may contain it
        ' either.
        Assert.Contains("password    = ***", result.Output)
        Assert.Contains("=== BEGIN JSON OUTPUT ===", result.Output)
        ' The raw JSON is echoed, so fixture fields such as server_name appear verbatim.
        Assert.Contains("""server_name"": ""storage01""", result.Output)
        Assert.DoesNotContain("secret", result.Output)
    End Sub

    <Fact>
    Sub LiveCheckThroughTheStandIn()
        Dim port = FreePort()
        Dim stateFile = Save(State().ToString())
        Dim info As New ProcessStartInfo(Built(Path.Combine("stubs", "ApplianceApi"), "ApplianceApi")) With {.RedirectStandardOutput = True}
        For Each arg In {$"port={port}", $"state={stateFile}", "username=admin", "password=secret"}
            info.ArgumentList.Add(arg)
        Next
        Using standIn = Process.Start(info)
            Try
                Assert.StartsWith("Listening on", standIn.StandardOutput.ReadLine())
                Dim live = Run("hostname=localhost", $"port={port}", "username=admin", "password=secret")
                Dim offline = Run("hostname=localhost", "username=admin", "password=secret", "testfile=" & stateFile)
                Assert.Equal(0, live.Code)
                ' Both runs read the same state file, so the HTTPS path must produce exactly the
                ' same text as the testfile path.
                Assert.Equal(offline.Output, live.Output)

                Dim refused = Run("hostname=localhost", $"port={port}", "username=admin", "password=wrong")
                Assert.Equal(3, refused.Code)
                Assert.StartsWith("UNKNOWN:", refused.Output)
            Finally
                standIn.Kill(True)
            End Try
        End Using
    End Sub

    <Fact>
    Sub SlowApiEndsInTimeout()
        ' Accepts connections into its backlog and never answers.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        ' The listener is started but nothing ever accepts or answers, so the plugin connects and
        ' then waits for a reply that never comes.
        silent.Start()
        Try
            Dim clock = Stopwatch.StartNew()
            Dim result = Run("hostname=127.0.0.1", $"port={CType(silent.LocalEndpoint, IPEndPoint).Port}", "username=admin", "password=secret", "timeout=2")
            ' With timeout=2, the plugin must give up within five seconds, which leaves room for
            ' process start-up.
            Assert.InRange(clock.Elapsed.TotalSeconds, 0, 5)
            Assert.Equal(3, result.Code)
            Assert.StartsWith("UNKNOWN:", result.Output)
        Finally
            silent.Stop()
        End Try
    End Sub

End Class
