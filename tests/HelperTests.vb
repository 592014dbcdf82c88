''' <summary>
''' Tests run the helper executable under mono as a separate process and check its exit code and
''' printed output. Each run points the helper at a registry folder through MONO_REGISTRY_PATH. Run
''' is the shared launcher. WriteDefaultValue builds a registry folder one key at a time, so a test
''' can add the file-type entry and then the open command, rerunning the helper after each step.
''' </summary>
Public Class HelperTests
    ''' <summary>
    ''' Four levels up from the test output folder; relative registry paths such as "stubs/registry"
    ''' resolve against it, since it becomes the working directory.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))

    'Starts the helper with mono from the repo root, as a user would, checks its exit code and returns what it prints
    Private Shared Function Run(exitCode As Integer, registry As String, ParamArray args As String()) As String
        Dim helper = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "iViewerHelper.exe")
        Dim info As New ProcessStartInfo("mono", """" & helper & """ " & String.Join(" ", args)) With {
            .WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        Using helperProcess = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a full output pipe cannot stall the
            ' child process.
            Dim output = helperProcess.StandardOutput.ReadToEnd()
            helperProcess.WaitForExit()
            Assert.Equal(exitCode, helperProcess.ExitCode)
            Return output
        End Using
    End Function

    Private Shared Sub WriteDefaultValue(registry As String, key As String, value As String)
        ' Writes the key's default value, which is a value element with an empty name, into
        ' ClassesRoot/key/values.xml.
        Dim folder = Directory.CreateDirectory(Path.Combine(registry, "ClassesRoot", key)).FullName
        File.WriteAllText(Path.Combine(folder, "values.xml"), "<values><value name="""" type=""string"">" & value & "</value></values>")
    End Sub

    <Fact>
    Public Sub StartsTheViewerWithTheParentTag()
        Dim tagFile = Path.GetTempFileName()
        File.WriteAllText(tagFile, "PARENT-01" & vbLf & "not passed on" & vbLf)
        ' Only the first line of the tag file reaches the viewer.
        Assert.Equal("tmap-viewer: PARENT-01" & vbLf, Run(0, "stubs/registry", tagFile))
    End Sub

    <Fact>
    Public Sub FailsWhenNoViewerCanBeStarted()
        Dim tagFile = Path.GetTempFileName()
        File.WriteAllText(tagFile, "PARENT-01")
        ' Starts as an empty registry folder and is filled step by step below.
        Dim registry = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' Both a run with no argument and a run with a nonexistent tag file fail without printing
        ' anything.
        Assert.Equal("", Run(1, "stubs/registry"))
        Assert.Equal("", Run(1, "stubs/registry", tagFile & ".missing"))
        Assert.Equal("", Run(1, registry, tagFile)) '.tmap not registered
        WriteDefaultValue(registry, ".tmap", "tmapfile")
        Assert.Equal("", Run(1, registry, tagFile)) 'no open command
        WriteDefaultValue(registry, "tmapfile/shell/open/command", "")
        Assert.Equal("", Run(0, registry, tagFile)) 'empty command: the helper ends quietly
    End Sub
End Class
