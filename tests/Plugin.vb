' Runs the built plugin and the appliance stand-in as processes, as a monitoring system runs them.
Module Plugin

    ''' <summary>
    ''' Trimming the trailing separator makes GetDirectoryName return the parent folder. For a base
    ''' of tests/bin/Debug/net10.0/ the next line yields Debug, and four steps up from net10.0 reach
    ''' the folder that holds tests, src and stubs.
    ''' </summary>
    Private ReadOnly BuildDir As String = AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
    Private ReadOnly Configuration As String = Path.GetFileName(Path.GetDirectoryName(BuildDir))
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(BuildDir, "..", "..", "..", ".."))

    Public Function Built(project As String, name As String) As String
        ' The other project must have been built with the same configuration as the tests and for
        ' net10.0, or the path points at nothing.
        Return Path.Combine(Root, project, "bin", Configuration, "net10.0", name)
    End Function

    Public Function Run(ParamArray args As String()) As (Code As Integer, Output As String)
        Dim info As New ProcessStartInfo(Built("src", "check_jovian")) With {.RedirectStandardOutput = True}
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using p = Process.Start(info)
            ' Output is read to the end before waiting, so a child that fills the pipe cannot
            ' block while the test waits for it to exit.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    ''' <summary>A fresh copy of stubs/appliance.json, to change in a test.</summary>
    Public Function State() As JObject
        Return JObject.Parse(File.ReadAllText(Path.Combine(Root, "stubs", "appliance.json")))
    End Function

    Public Function Save(content As String) As String
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, content)
        Return file
    End Function

    ''' <summary>The offline check of a state, with the mandatory parameters.</summary>
    Public Function Check(state As JObject, ParamArray extra As String()) As (Code As Integer, Output As String)
        Return Run({"hostname=appliance", "username=admin", "password=secret", "testfile=" & Save(state.ToString())}.Concat(extra).ToArray())
    End Function

    Public Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

End Module
