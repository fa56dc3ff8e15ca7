Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Timers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Module-level state here (timeout, debug flag, timer and the raise-only return code) is shared by
''' Main and the helpers, so any helper can end the process with a result line and exit code.
''' </summary>
Module check_jovianDSS

    Const AUTHOR As String = "Sample Software Ltd"
    Const EMAIL As String = "support@vendor.example"
    Const PROGRAMNAME As String = "check_jovian"
    Const VERSION As String = "Revision: 1.2"

    ''' <summary>
    ''' Exit codes 0 to 3 are also indexes into the status word array in ExitToNagios, so these
    ''' values and that array's order must stay aligned.
    ''' </summary>
    Const OK As Integer = 0
    Const WARNING As Integer = 1
    Const CRITICAL As Integer = 2
    Const UNKNOWN As Integer = 3

    ''' <summary>
    ''' Starts at -1 so the first assignment through ReturnCode, the OK at the start of output
    ''' building, always takes effect; failures before that point bypass it and pass UNKNOWN to
    ''' ExitToNagios directly.
    ''' </summary>
    Private _returnCode As Integer = -1
    ''' <summary>
    ''' Set by the debug argument; Main and the helpers print stack traces and diagnostic sections
    ''' only when it is True.
    ''' </summary>
    Dim debug As Boolean = False

    ''' <summary>
    ''' One-shot watchdog: Main arms it after argument parsing, its Elapsed event runs
    ''' PluginTimedOut, and ExitToNagios disarms it so it cannot fire during a normal exit.
    ''' </summary>
    Private WithEvents Timer As New Timers.Timer()
    ''' <summary>
    ''' In seconds; read by the watchdog interval, by the HTTP client timeout (one second less) and
    ''' by the timeout message, and changed by the timeout argument.
    ''' </summary>
    Dim timeout As Integer = 15

    ' The return code can only be raised, never lowered.
    Private Property ReturnCode As Integer
        Get
            Return _returnCode
        End Get
        Set(value As Integer)
            ' Because lower values are ignored, a WARNING from one pool after a CRITICAL from
            ' another leaves the code at 2, so the worst state found wins whatever the order of
            ' checks.
            If value > _returnCode Then
                _returnCode = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parses name=value arguments, loads the combined JSON from the REST endpoints or a test file,
    ''' maps it into system, disk, pool, vDev and cluster objects, then grades them into one summary
    ''' line with performance data plus detail lines; every path ends in ExitToNagios, which ends
    ''' the process, so nothing after a failing check runs.
    ''' </summary>
    Sub Main(args As String())
        ' This program only returns numeric values so we have to force the locale to US.
        ' This way we avoid issues parsing numeric values in non-US languages (eg. '1,500'
        ' instead of '1.500').
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture

        Dim cliHostname As String = Nothing
        Dim cliPort As Integer = 82
        Dim cliUsername As String = Nothing
        Dim cliPassword As String = Nothing
        ' Thresholds are fractions of pool capacity; the usedwarn and usedcrit arguments are
        ' percentages divided by 100, so usedwarn=80 becomes 0.8.
        Dim cliUsedWarn As Double = 0.9
        Dim cliUsedCrit As Double = 0.95
        Dim cliClusterNode As Boolean = False
        Dim cliTestfile As String = ""
        ' Filled while parsing the JSON and read while building the output; disks is keyed by name
        ' so vDev entries can be resolved to full disk records.
        Dim pools As New List(Of Pool)()
        Dim disks As New Dictionary(Of String, Disk)
        Dim smarts As New Dictionary(Of String, Boolean)
        Dim nodes As New List(Of ClusterNode)
        Dim res As New List(Of ClusterResource)

        Try
            ' Define a dictionary that maps command-line arguments to actions.
            Dim argumentActions As New Dictionary(Of String, Action(Of String))(StringComparer.OrdinalIgnoreCase) From {
                {"hostname", Sub(v) cliHostname = v},
                {"port", Sub(v) cliPort = v},
                {"username", Sub(v) cliUsername = v},
                {"password", Sub(v) cliPassword = v},
                {"usedwarn", Sub(v) cliUsedWarn = v / 100},
                {"usedcrit", Sub(v) cliUsedCrit = v / 100},
                {"clusternode", Sub(v) cliClusterNode = True},
                {"debug", Sub(v) debug = True},
                {"version", Sub(v) PrintVersion()},
                {"usage", Sub(v) PrintUsage()},
                {"help", Sub(v) PrintHelp()},
                {"timeout", Sub(v) timeout = v},
                {"testfile", Sub(v) cliTestfile = v}
            }

            ' Loop over each command-line argument and invoke the corresponding action.
            For Each arg As String In args
                ' Split the argument on the '=' character
                Dim parts As String() = arg.Split(New String() {"="}, 2, StringSplitOptions.RemoveEmptyEntries)
                ' Splitting with a limit of 2 keeps any further '=' inside the value, so
                ' password=a=b yields a=b; with empty entries removed, "hostname=" leaves only the
                ' name and a Nothing value, which the mandatory check below rejects.
                Dim paramName As String = parts(0)
                Dim paramValue As String = If(parts.Length > 1, parts(1), Nothing)

                ' Search for arguments in the dictionary and call the mapped action.
                If argumentActions.ContainsKey(paramName) Then
                    ' Arguments run in order, so help or version exits before later arguments are
                    ' read and before the mandatory check, while an unknown name ends the run with
                    ' UNKNOWN at that point.
                    argumentActions(paramName).Invoke(paramValue)
                Else
                    ExitToNagios(UNKNOWN, $"Unknown cli parameter '{paramName}'. Use 'help' to see valid options.")
                End If
            Next

            ' Checked only after all arguments are read, so mandatory values may appear in any
            ' order.
            If {cliHostname, cliUsername, cliPassword}.Any(Function(i) String.IsNullOrEmpty(i)) Then
                ExitToNagios(UNKNOWN, "Mandatory parameters are missing. Use 'help' or 'usage' to see valid options.")
            End If

            If debug Then
                Console.WriteLine("=== BEGIN COMMANDLINE ARGS ===")
                Console.WriteLine($"hostname    = {cliHostname}")
                Console.WriteLine($"port        = {cliPort}")
                Console.WriteLine($"username    = {cliUsername}")
                Console.WriteLine($"password    = ***")
                Console.WriteLine($"usedWarn    = {cliUsedWarn:P0}")
                Console.WriteLine($"usedCrit    = {cliUsedCrit:P0}")
                Console.WriteLine($"clusternode = {cliClusterNode}")
                Console.WriteLine($"debug       = {debug}")
                Console.WriteLine($"timeout     = {timeout}")
                Console.WriteLine("=== END COMMANDLINE ARGS ===")
            End If

            ' AutoReset False makes the timer fire only once; it starts here, so argument parsing
            ' is not counted, but the REST calls and all later parsing are.
            Timer.AutoReset = False
            Timer.Interval = TimeSpan.FromSeconds(timeout).TotalMilliseconds
            Timer.Enabled = True

            ' get json
            Dim apiJsonString As String
            ' A testfile argument replaces the network calls; the file must hold the same combined
            ' shape that Call_REST_API builds, with one top-level key per endpoint path.
            If cliTestfile = "" Then
                apiJsonString = Call_REST_API(cliHostname, cliPort, cliUsername, cliPassword)
            Else
                apiJsonString = JSON_Test_Output(cliTestfile)
            End If

            ' ExitToNagios ends the process, so no Else branch is needed before the parsing that
            ' follows.
            If String.IsNullOrEmpty(apiJsonString) Then
                ExitToNagios(UNKNOWN, "Empty JSON response")
            End If

            If debug Then
                Console.Write(vbCrLf & "=== BEGIN JSON OUTPUT ===" & vbCrLf)
                Console.Write(vbCrLf & JToken.Parse(apiJsonString).ToString & vbCrLf)
                Console.Write(vbCrLf & "=== END JSON OUTPUT ===" & vbCrLf)
            End If

            Dim apiData As JObject = Nothing
            Dim o As JToken = Nothing

            ' Parse failures get their own UNKNOWN message here instead of the generic internal
            ' error of the outer Catch.
            Try
                apiData = JObject.Parse(apiJsonString)
            Catch ex As Exception
                ExitToNagios(UNKNOWN, "Invalid JSON returned: " & ex.Message)
            End Try

            ' parse 1 : system

            If apiData("product")("error").HasValues Then
                ' Each endpoint section is checked for a non-empty error object before its data is
                ' read; Call_REST_API stores failed HTTP calls in this class, message and url form
                ' without a data key, so reading data without this check would fail.
                ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("product")("error").Value(Of String)("class")} - Message: {apiData("product")("error").Value(Of String)("message")} - URL: {apiData("product")("error").Value(Of String)("url")}")
            End If
            ' o is reused as a cursor on the current section's data.
            o = apiData("product")("data")

            Dim systemInfo As New System With {
                .Systemname = o.Value(Of String)("server_name"),
                .Version = o.Value(Of String)("version_name"),
                .SN = o.Value(Of String)("serial_number")
            }

            If apiData("system/boot-medium")("error").HasValues Then
                ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("system/boot-medium")("error").Value(Of String)("class")} - Message: {apiData("system/boot-medium")("error").Value(Of String)("message")} - URL: {apiData("system/boot-medium")("error").Value(Of String)("url")}")
            End If
            o = apiData("system/boot-medium")("data")

            ' Any state other than exactly "healthy" later makes the result CRITICAL.
            systemInfo.BootMedium = o.Value(Of String)("state")


            ' parse 2 : Disk-Info

            If apiData("disks/smart")("error").HasValues Then
                ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("disks/smart")("error").Value(Of String)("class")} - Message: {apiData("disks/smart")("error").Value(Of String)("message")} - URL: {apiData("disks/smart")("error").Value(Of String)("url")}")
            End If

            ' smart-testergebnisse aller disks zwischenspeichern
            For Each smartData As JObject In apiData("disks/smart")("data")
                ' SMART results are keyed by disk name so the disk loop below can join them; a
                ' repeated name makes Dictionary.Add throw, which ends as an internal error.
                smarts.Add(smartData.Value(Of String)("name"), smartData.Value(Of Boolean)("smart_test_passed"))
            Next

            If apiData("disks")("error").HasValues Then
                ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("disks")("error").Value(Of String)("class")} - Message: {apiData("disks")("error").Value(Of String)("message")} - URL: {apiData("disks")("error").Value(Of String)("url")}")
            End If

            For Each diskData As JObject In apiData("disks")("data")
                Dim diskInfo = New Disk With {
                    .Name = diskData.Value(Of String)("name"),
                    .Slot = diskData.Value(Of String)("path"),
                    .Size = diskData.Value(Of Long)("size"),
                    .SN = diskData.Value(Of String)("sn"),
                    .Model = diskData.Value(Of String)("model"),
                    .Origin = diskData.Value(Of String)("origin"),
                    .Assignment = diskData.Value(Of String)("assignment")
                }

                ' Disks without a SMART entry keep the value SmartTestPassed starts with in the
                ' Disk type.
                If smarts.ContainsKey(diskInfo.Name) Then
                    diskInfo.SmartTestPassed = smarts(diskInfo.Name)
                End If

                ' Disk names must be unique here too, since the vDev loop below looks disks up by
                ' this name.
                disks.Add(diskInfo.Name, diskInfo)
            Next


            ' parse 3 : Pool-Info

            If apiData("pools")("error").HasValues Then
                ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("pools")("error").Value(Of String)("class")} - Message: {apiData("pools")("error").Value(Of String)("message")} - URL: {apiData("pools")("error").Value(Of String)("url")}")
            End If

            For Each poolData As JObject In apiData("pools")("data")
                Dim poolInfo As New Pool With {
                    .Name = poolData.Value(Of String)("name"),
                    .Health = poolData.Value(Of String)("health"),
                    .TotalSize = poolData.Value(Of Long)("size"),
                    .AvailableSize = poolData.Value(Of Long)("available")
                }
                ' Example: size 1000 and available 150 give UsedSize 850 and UsedPercent 0.85; a
                ' zero size gives 0 instead of dividing by zero.
                poolInfo.UsedSize = poolInfo.TotalSize - poolInfo.AvailableSize
                poolInfo.UsedPercent = If(poolInfo.TotalSize > 0, poolInfo.UsedSize / poolInfo.TotalSize, 0)
                pools.Add(poolInfo)

                For Each vDevData As JToken In poolData("vdevs")
                    Dim vDevInfo As New VDev With {
                    .Name = vDevData.Value(Of String)("name"),
                    .Health = vDevData.Value(Of String)("health")
                    }

                    ' Type is only overwritten when the API gives a non-empty string, so an empty
                    ' type keeps whatever VDev starts with.
                    If vDevData.Value(Of String)("type").Length > 0 Then
                        vDevInfo.Type = vDevData.Value(Of String)("type")
                    End If

                    poolInfo.vDevs.Add(vDevInfo)

                    For Each diskData As JToken In vDevData("disks")
                        ' A vDev disk entry only names a disk, so the full record comes from the
                        ' disks dictionary; a name missing there throws KeyNotFoundException and
                        ' ends as an internal error.
                        Dim vDevDisk As Disk = disks(diskData.Value(Of String)("name"))
                        ' Health is taken from the vDev listing, not from the disks endpoint, so
                        ' it is only set for disks that belong to some vDev.
                        vDevDisk.Health = diskData.Value(Of String)("health")
                        vDevInfo.disks.Add(vDevDisk)
                    Next
                Next
            Next


            ' Cluster sections are always fetched by Call_REST_API but only read when clusternode
            ' is set, so an error in them only matters with that flag.
            If cliClusterNode Then
                ' get cluster nodes
                If apiData("cluster/nodes")("error").HasValues Then
                    ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("cluster/nodes")("error").Value(Of String)("class")} - Message: {apiData("cluster/nodes")("error").Value(Of String)("message")} - URL: {apiData("cluster/nodes")("error").Value(Of String)("url")}")
                End If

                For Each nodeData As JObject In apiData("cluster/nodes")("data")
                    Dim node As New ClusterNode With {
                        .Id = nodeData.Value(Of String)("id"),
                        .Status = nodeData.Value(Of String)("status"),
                        .Reachable = nodeData.Value(Of Boolean)("reachable"),
                        .Localnode = nodeData.Value(Of Boolean)("localnode"),
                        .Hostname = nodeData.Value(Of String)("hostname")
                    }
                    nodes.Add(node)
                Next

                ' get ha services
                If apiData("cluster/resources")("error").HasValues Then
                    ExitToNagios(UNKNOWN, $"API error response! Class: {apiData("cluster/resources")("error").Value(Of String)("class")} - Message: {apiData("cluster/resources")("error").Value(Of String)("message")} - URL: {apiData("cluster/resources")("error").Value(Of String)("url")}")
                End If

                For Each resourceData As JObject In apiData("cluster/resources")("data")
                    Dim resource As New ClusterResource With {
                        .Managed = resourceData.Value(Of Boolean)("managed"),
                        .Name = resourceData.Value(Of String)("name"),
                        .Status = resourceData.Value(Of String)("status"),
                        .NodeId = resourceData.Value(Of String)("node_id")
                    }
                    res.Add(resource)
                Next
            End If

            ' Each flag only picks the healthy or fault word of its summary item; the exit code is
            ' raised separately through ReturnCode at each failure.
            Dim systemIsHealthy = True
            Dim poolIsHealthy = True
            Dim vDevIsHealthy = True
            Dim diskIsHealthy = True
            Dim clusterIsHealthy = True

            ' Raises the -1 start value to 0, so later checks can only push it up to WARNING or
            ' CRITICAL.
            ReturnCode = OK

            Dim sb = New Text.StringBuilder()
            Dim plugindata = New Text.StringBuilder()
            ' Starts with the " | " separator that divides performance data from the readable
            ' summary on the first output line.
            Dim perfdata = New Text.StringBuilder(" | ")

            ' Build Plugin output
            If systemInfo.BootMedium <> "healthy" Then
                systemIsHealthy = False
                ReturnCode = CRITICAL
                ' Failing values are wrapped in double asterisks and warnings in single ones, so
                ' the faulty item stands out in the detail text.
                plugindata.Append($"<<System>> {systemInfo.Systemname}, Version: {systemInfo.Version} - S/N: {systemInfo.SN}, BootMedium: [**{systemInfo.BootMedium}**]" & vbCrLf)
            Else
                plugindata.Append($"<<System>> {systemInfo.Systemname}, Version: {systemInfo.Version}, S/N: {systemInfo.SN}, BootMedium: [{systemInfo.BootMedium}]" & vbCrLf)
            End If

            If cliClusterNode Then

                ' Filled with the Id of the node flagged as local while the node list is
                ' enumerated; if no node is local it stays empty and resources are compared
                ' against that.
                Dim localNode = ""

                plugindata.Append("<<Cluster>> ")

                ' Select is lazy, so this lambda, with its side effects on localNode,
                ' clusterIsHealthy and ReturnCode, only runs when String.Join enumerates it below;
                ' that join must happen before the resources are enumerated, or every resource
                ' would be compared against an unset localNode.
                Dim clusterNodes = nodes.Select(
                    Function(n)
                        If n.Localnode Then
                            localNode = n.Id
                        End If
                        ' Only the exact lowercase "online" counts as healthy; any other status,
                        ' including a different case, makes the result CRITICAL.
                        If n.Status <> "online" Then
                            clusterIsHealthy = False
                            ReturnCode = CRITICAL
                            Return $"Node: {n.Hostname} [**{n.Status}**]"
                        Else
                            Return $"Node: {n.Hostname} [{n.Status}]"
                        End If
                    End Function)

                plugindata.Append(String.Join(" - ", clusterNodes) & vbCrLf)

                Dim clusterResources = res.Select(
                    Function(resource)
                        ' A resource not reported exactly as "started" makes the result CRITICAL;
                        ' the owner column is a case-sensitive match of its NodeId against the
                        ' local node's Id.
                        If resource.Status <> "started" Then
                            clusterIsHealthy = False
                            ReturnCode = CRITICAL
                            Return $" >> Resource: {resource.Name}, Owner: [{If(StrComp(resource.NodeId, localNode, CompareMethod.Binary) = 0, "local", "remote")}] - Status: [**{resource.Status}**]"
                        Else
                            Return $" >> Resource: {resource.Name}, Owner: [{If(StrComp(resource.NodeId, localNode, CompareMethod.Binary) = 0, "local", "remote")}] - Status: [{resource.Status}]"
                        End If
                    End Function)

                plugindata.Append(String.Join(vbCrLf, clusterResources) & vbCrLf)
            End If

            Dim diskCount = 0
            Dim smartOkCount = 0
            Dim smartFailCount = 0

            For Each keyValue In disks
                Dim physicalDisk = keyValue.Value

                ' Only disks whose origin is "local" in any case are counted and graded; others
                ' are skipped entirely, so their SMART result does not affect the outcome.
                If physicalDisk.Origin.Equals("local", StringComparison.OrdinalIgnoreCase) Then
                    diskCount += 1
                    If Not physicalDisk.SmartTestPassed Then
                        diskIsHealthy = False
                        ReturnCode = CRITICAL
                        smartFailCount += 1
                    Else
                        smartOkCount += 1
                    End If
                End If

            Next

            ' Example: five local disks with one failed test give "Total: 5 - SMART OK: 4 - Fail:
            ' 1".
            plugindata.Append($"<<Phy. Disks>> Total: {diskCount} - SMART OK: {smartOkCount} - Fail: {smartFailCount}" & vbCrLf)

            ' Loop through each pool
            For Each poolItem In pools
                plugindata.Append($"<<Pool>> {poolItem.Name}")
                ' Performance data follows label=value%;warn;crit;min;max; a pool named tank at
                ' UsedPercent 0.853 with default thresholds gives 'tank'=85%;90;95;0;100, the "0"
                ' format rounding to whole percents.
                perfdata.Append($"'{poolItem.Name}'={poolItem.UsedPercent * 100:0}%;{cliUsedWarn * 100:0};{cliUsedCrit * 100:0};0;100 ")
                ' Pool and vDev health must equal "ONLINE" exactly, case included, unlike the
                ' case-insensitive disk health test below.
                If poolItem.Health <> "ONLINE" Then
                    ReturnCode = CRITICAL
                    poolIsHealthy = False
                    plugindata.Append($" [**{poolItem.Health}**]")
                Else
                    plugindata.Append($" [{poolItem.Health}]")
                End If

                ' Comparisons are strict, so with default thresholds a pool at exactly 95% is
                ' WARNING and one at exactly 90% stays OK; critical is tested first, so a pool
                ' above both limits is reported once as CRITICAL.
                If poolItem.UsedPercent > cliUsedCrit Then
                    ReturnCode = CRITICAL
                    poolIsHealthy = False
                    plugindata.Append($" Total: {ByteToReadAbleSize(poolItem.TotalSize)} - Used: {ByteToReadAbleSize(poolItem.UsedSize)} (**{poolItem.UsedPercent:P0}**) - Free: {ByteToReadAbleSize(poolItem.TotalSize - poolItem.UsedSize)} " & vbCrLf)
                ElseIf poolItem.UsedPercent > cliUsedWarn Then
                    ReturnCode = WARNING
                    poolIsHealthy = False
                    plugindata.Append($" Total: {ByteToReadAbleSize(poolItem.TotalSize)} - Used: {ByteToReadAbleSize(poolItem.UsedSize)} (*{poolItem.UsedPercent:P0}*) - Free: {ByteToReadAbleSize(poolItem.TotalSize - poolItem.UsedSize)} " & vbCrLf)
                Else
                    plugindata.Append($" Total: {ByteToReadAbleSize(poolItem.TotalSize)} - Used: {ByteToReadAbleSize(poolItem.UsedSize)} ({poolItem.UsedPercent:P0}) - Free: {ByteToReadAbleSize(poolItem.TotalSize - poolItem.UsedSize)} " & vbCrLf)
                End If

                ' Loop through each vDev in the pool
                Dim lines As New List(Of String)
                For Each vDevItem In poolItem.vDevs
                    Dim online = 0
                    Dim offline = 0

                    Dim vDevPlugindata = New Text.StringBuilder()

                    For Each vDevDisk In vDevItem.disks
                        ' Disk health only feeds the vDev's text line; offline disks do not raise
                        ' ReturnCode themselves, which follows the vDev health check below.
                        If vDevDisk.Health.Equals("ONLINE", StringComparison.OrdinalIgnoreCase) Then
                            online += 1
                        Else
                            offline += 1
                        End If
                    Next

                    If vDevItem.Health <> "ONLINE" Then
                        ReturnCode = CRITICAL
                        vDevIsHealthy = False
                        vDevPlugindata.Append($" >> vDev: {vDevItem.Name} [**{vDevItem.Health}**] - Type: {vDevItem.Type}")
                    Else
                        vDevPlugindata.Append($" >> vDev: {vDevItem.Name} [{vDevItem.Health}] - Type: {vDevItem.Type}")
                    End If

                    ' When no disk is offline the count pair reads like (4/0); otherwise the
                    ' failures are highlighted with their own count.
                    If offline > 0 Then
                        ' Disks in VDEV are broken
                        vDevPlugindata.Append($" - Phy. Disks: {vDevItem.disks.Count} (OK: {online} - **Fail: {offline}**)")
                    Else
                        ' Everything is OK
                        vDevPlugindata.Append($" - Phy. Disks: {vDevItem.disks.Count} ({online}/{offline})")
                    End If

                    lines.Add(vDevPlugindata.ToString)

                Next

                ' Each pool contributes its summary line followed by one line per vDev.
                plugindata.Append(String.Join(vbCrLf, lines))
                plugindata.Append(vbCrLf)
            Next

            Dim summaryList As New List(Of String)

            summaryList.Add($"System: [{If(systemIsHealthy, "healthy", "fault")}]")

            summaryList.Add($"Disks: [{If(diskIsHealthy, "healthy", "fault")}]")

            If cliClusterNode Then
                summaryList.Add($"Cluster: [{If(clusterIsHealthy, "healthy", "fault")}]")
            End If

            ' Pool and vDev items and the performance data appear only when at least one pool
            ' exists, so a system without pools still reports System, Disks and, with the flag,
            ' Cluster.
            If pools.Count > 0 Then
                summaryList.Add($"Pools: [{If(poolIsHealthy, "healthy", "fault")}]")
                summaryList.Add($"vDevs: [{If(vDevIsHealthy, "healthy", "fault")}]")
            End If

            sb.Append(String.Join(" - ", summaryList))

            If pools.Count > 0 Then
                sb.Append(perfdata.ToString() & vbCrLf)
            End If

            ' The first line is the summary with performance data, trimmed; the detail lines
            ' follow with trailing line breaks removed so the output ends on text.
            ExitToNagios(ReturnCode, sb.ToString().Trim() & vbCrLf & plugindata.ToString().TrimEnd(ControlChars.Cr, ControlChars.Lf))

        Catch ex As Exception
            ' Exceptions not handled earlier, such as a failed argument conversion or missing JSON
            ' keys, end here as UNKNOWN.
            If debug Then Console.WriteLine(ex.StackTrace)
            ExitToNagios(UNKNOWN, "UNKNOWN: Internal Plugin Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches each endpoint in turn with one HttpClient and merges the responses into one JSON
    ''' object keyed by the endpoint path without its leading slash, e.g. "disks/smart"; a
    ''' non-success status does not stop the loop but is stored as an error object under that key
    ''' for Main to report.
    ''' </summary>
    Public Function Call_REST_API(hostname As String, port As Integer, username As String, password As String) As String
        Dim baseUrl As String = $"https://{hostname}:{port}/api/v4"
        Dim endpoints As String() = {
            "/pools",
            "/product",
            "/system/boot-medium",
            "/disks",
            "/disks/smart",
            "/cluster/resources",
            "/cluster/nodes"
        }

        Dim combinedJson As New JObject()

        Dim handler As New HttpClientHandler With {
            .ServerCertificateCustomValidationCallback = Function(message, cert, chain, errors) True
        }

        Try
            Using client As New HttpClient(handler)
                ' Basic authentication sends username:password as Base64 of its UTF-8 bytes, set
                ' once as a default header so every endpoint request carries it.
                Dim authBytes As Byte() = Text.Encoding.UTF8.GetBytes($"{username}:{password}")
                Dim base64Auth As String = Convert.ToBase64String(authBytes)
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", base64Auth)
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                ' One second below the watchdog interval; a timeout of 1 gives a zero span, which
                ' HttpClient rejects with an exception that the Catch below reports as UNKNOWN.
                client.Timeout = TimeSpan.FromSeconds(timeout - 1)

                For Each endpoint In endpoints
                    ' .Result blocks until each request completes, so endpoints are fetched one
                    ' after another and their times add up against the watchdog.
                    Dim responseBody = client.GetAsync(baseUrl & endpoint).Result
                    If responseBody.IsSuccessStatusCode Then
                        Dim jsonResponse As String = responseBody.Content.ReadAsStringAsync().Result

                        ' remove leading slash to use it as property name inside the json
                        Dim normalizedKey As String = endpoint.TrimStart("/"c)
                        combinedJson.Add(normalizedKey, JToken.Parse(jsonResponse))
                    Else
                        ' The stored class is the numeric HTTP status, e.g. 401, which Main prints
                        ' in its API error message.
                        combinedJson.Add(endpoint.TrimStart("/"c), New JObject From {{"error", New JObject From {{"class", CInt(responseBody.StatusCode)}, {"message", $"Error: {responseBody.StatusCode}"}, {"url", baseUrl & endpoint}}}})
                    End If
                Next
            End Using
            Return combinedJson.ToString()
        Catch ex As Exception
            If debug Then Console.WriteLine(ex.StackTrace)
            ' Network, name resolution, TLS and timeout failures exit here with UNKNOWN, so Main
            ' never receives a partial object.
            ExitToNagios(UNKNOWN, "UNKNOWN: Error calling open-e REST-API: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a saved combined JSON document so the grading in Main can run without a live system; a
    ''' missing or unreadable file exits with UNKNOWN.
    ''' </summary>
    Public Function JSON_Test_Output(testfile As String) As String
        Try
            If Not IO.File.Exists(testfile) Then
                Throw New IO.FileNotFoundException($"Test-Datei nicht gefunden: {testfile}")
            End If
            Return IO.File.ReadAllText(testfile, Text.Encoding.UTF8)
        Catch ex As Exception
            If debug Then Console.WriteLine(ex.StackTrace)
            ExitToNagios(UNKNOWN, "UNKNOWN: Error calling JSON test output: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stops the watchdog, prints one line made of the status word picked by using the code as an
    ''' index, a fixed label and the message, flushes so the text survives the exit, and ends the
    ''' process with that code; only codes 0 to 3 are valid indexes.
    ''' </summary>
    Public Sub ExitToNagios(returnCode As Integer, message As String)
        Timer.Enabled = False

        Dim returnText As String() = {"OK", "WARNING", "CRITICAL", "UNKNOWN"}
        Console.WriteLine($"{returnText(returnCode)}: JovianDSS {message}")
        Console.Out.Flush()

        Environment.Exit(returnCode)
        End
    End Sub

    ''' <summary>
    ''' Runs when the watchdog fires and ends the whole process, even while Main is still blocked
    ''' waiting on a request.
    ''' </summary>
    Public Sub PluginTimedOut(sender As Object, e As EventArgs) Handles Timer.Elapsed
        ExitToNagios(UNKNOWN, "Plugin terminated. Timeout reached! (" & timeout & " sec)")
    End Sub

    ''' <summary>
    ''' Prints the argument reference and exits with OK, so help ends the run even when other
    ''' arguments were valid.
    ''' </summary>
    Public Sub PrintHelp()
        Console.WriteLine()
        Console.WriteLine("check_jovian - " + VERSION)
        Console.WriteLine("Copyright (C) 2026-" + Date.Now.Year.ToString() + " " + AUTHOR)
        Console.WriteLine("Report bugs to: " + EMAIL)
        Console.WriteLine()
        Console.WriteLine("check_jovian plugin for Monitoring systems. Monitors the integrity of an Open-E JovianDSS via REST API v4")
        Console.WriteLine()
        Console.WriteLine("Usage:")
        Console.WriteLine("     hostname    - IP address or FQDN of Open-E JovianDSS ")
        Console.WriteLine("     port        - Port for REST API (default: 82)")
        Console.WriteLine("     username    - Username for API access")
        Console.WriteLine("     password    - Password for API access")
        Console.WriteLine("     usedWarn    - Warning threshold for pool space usage in % (default=90)")
        Console.WriteLine("     usedCrit    - Critical threshold for pool space usage in % (default=95)")
        Console.WriteLine("     clusternode - Enable cluster node monitoring")
        Console.WriteLine("     timeout     - Seconds before the plugin times out (default = 15)")
        Console.WriteLine("     version     - Show Plugin version")
        Console.WriteLine("     help        - Show this text")
        Console.WriteLine("     debug       - Print details. NOT for use in production")
        Environment.Exit(OK)
        End
    End Sub

    ''' <summary>
    ''' Prints the minimal command line and exits with OK before any check runs.
    ''' </summary>
    Public Sub PrintUsage()
        Console.WriteLine()
        Console.WriteLine("check_jovian hostname=<hostname> username=<username> password=<password>" & vbNewLine)
        Console.WriteLine("Copyright (C) 2026-" + Date.Now.Year.ToString() + " " + AUTHOR)
        Console.WriteLine("Report Bugs to: " + EMAIL)
        Environment.Exit(OK)
        End
    End Sub

    ''' <summary>
    ''' Prints version and contact lines and exits with OK before any check runs.
    ''' </summary>
    Public Sub PrintVersion()
        Console.WriteLine()
        Console.WriteLine("check_jovian - " + VERSION)
        Console.WriteLine("Copyright (C) 2026-" + Date.Now.Year.ToString() + " " + AUTHOR)
        Console.WriteLine("Report Bugs to: " + EMAIL)
        Environment.Exit(OK)
        End
    End Sub

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or the largest suffix is reached; 1536 gives
    ''' "1.5 KB" and 5,000,000,000,000 gives "4.5 TB", while values below 1024, negatives included,
    ''' stay in bytes.
    ''' </summary>
    Private Function ByteToReadAbleSize(bytes As Long) As String
        Dim suffix As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        Dim i As Integer = 0
        Dim size As Double = bytes
        While size >= 1024 AndAlso i < suffix.Length - 1
            size /= 1024
            i += 1
        End While

        Return $"{size:0.0} {suffix(i)}"
    End Function

End Module
