' M2T reads and writes in its own folder, which all tests share.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs M2T.exe as a user does, under Mono, on a run that the MACRO stand-in writes into the
''' program folder.
''' </summary>
Public Class M2TTests

    ' Main returns -1; the exit status keeps its low byte.
    Const Failed As Integer = 255

    ''' <summary>
    ''' Tests run M2T.exe with this folder as its working directory, and WriteRun writes run.log and
    ''' run.bin here, so every path below resolves against it.
    ''' </summary>
    Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function Run(ByVal args As String, Optional ByVal find As String = Nothing, Optional ByVal replacement As String = Nothing) As Integer
        ' Removes every .m2t and .err file left by an earlier test, so each assertion reads only
        ' what this run produced.
        For Each old In Directory.GetFiles(Folder, "*.m2t").Concat(Directory.GetFiles(Folder, "*.err"))
            File.Delete(old)
        Next
        ' The output folder is deleted with its contents so that CopiesToTheOutputFolder cannot
        ' pass on a copy made by an earlier test.
        If Directory.Exists(Path.Combine(Folder, "output")) Then Directory.Delete(Path.Combine(Folder, "output"), True)
        ' A fresh run.log is written every time, so a log edited by an earlier test never carries
        ' over.
        Macro.Macro.WriteRun(Folder)
        ' The edit happens after the log is written and before M2T starts; a replacement of ""
        ' deletes the found text.
        If find IsNot Nothing Then
            Dim log As String = Path.Combine(Folder, "run.log")
            File.WriteAllText(log, File.ReadAllText(log).Replace(find, replacement))
        End If
        ' The arguments stay one string after "M2T.exe", so "run.bin /W3" reaches M2T as two
        ' arguments; UseShellExecute must be False for the environment variable below to be
        ' passed.
        Dim start As New ProcessStartInfo("mono", "M2T.exe " & args) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        ' MONO_IOMAP set to all lets Mono resolve Windows-style paths and file-name case.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using m2t = Process.Start(start)
            ' ExitCode can only be read once the process has exited.
            m2t.WaitForExit()
            Return m2t.ExitCode
        End Using
    End Function

    Private Shared Function Lines(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, name))
    End Function

    Private Shared Function FirstData(ByVal name As String) As String
        Dim m2t As String() = Lines(name)
        ' The first data row is the line right after this exact header; if the header is missing,
        ' IndexOf gives -1 and the file's first line is returned.
        Return m2t(Array.IndexOf(m2t, "*Time (YYYYMMDDHHMM)    Drainage_mm/h  Pest._flux_to_drains_mg/m2/h") + 1)
    End Function

    <Fact>
    Public Sub ConvertsARun()
        Assert.Equal(1, Run("run.bin"))
        ' LogRules shows the suffix following the compound type: parent gives _p, metabolite gives
        ' _m.
        Dim m2t As String() = Lines("macro00012_p.m2t")
        Assert.Equal({"*   Compound : Stubazin", "*   Crop : Winter cereals", "*   Type of compound : parent",
                      "*   Scenario : D3 Vredepeel", "*   Surface water", "*   Run ID : 12",
                      "*   Simulation period from year 1975 to 1984"}, m2t.Skip(1).Take(7))
        Assert.Equal({"$   Application type : Spray to soil",
                      "*   Number of applications (-) ", "#    2 ",
                      "*   Application (-)     Date (-)       Mass (g ai/ha)",
                      "#    1                  29-Apr-1974     1000 ",
                      "#    2                  14-May-1974     500 "}, m2t.Skip(9).Take(6))
        ' The run starts in 1975, yet the first row is 1981, six years later; with /W3 it is 1978.
        Assert.Equal(" 198101010000           0.000000E+00   0.000000E+00", FirstData("macro00012_p.m2t"))
    End Sub

    <Fact>
    Public Sub WarmUpYearsAreSet()
        Assert.Equal(1, Run("run.bin /W3"))
        Assert.Equal(" 197801010000           0.000000E+00   0.000000E+00", FirstData("macro00012_p.m2t"))
    End Sub

    <Fact>
    Public Sub CopiesToTheOutputFolder()
        Assert.Equal(1, Run("run.bin /C"))
        Assert.Equal(Lines("macro00012_p.m2t"), File.ReadAllLines(Path.Combine(Folder, "output", "macro00012_p.m2t")))
    End Sub

    <Theory>
    <InlineData("none.bin", Nothing, Nothing, Failed, "File not found: ")>
    <InlineData("run.bin /Wx", Nothing, Nothing, Failed, "An error occured: Conversion from string ""x""")>
    <InlineData("run.bin", "Run ID : 12", "", Failed, "The name of the m2t file could not be determined")>
    <InlineData("run.bin /Q", Nothing, Nothing, 1, "Unknown argument: /Q")>
    Public Sub FailuresGoToTheErrFile(ByVal args As String, ByVal find As String, ByVal replacement As String, ByVal code As Integer, ByVal message As String)
        Assert.Equal(code, Run(args, find, replacement))
        ' The .err name comes from the first argument, so "none.bin" is checked in none.err even
        ' though that input does not exist.
        Assert.Contains(message, File.ReadAllText(Path.Combine(Folder, Path.ChangeExtension(args.Split(" "c)(0), ".err"))))
    End Sub

    <Theory>
    <InlineData("parent", "metabolite", "macro00012_m.m2t", "#    1                  29-Apr-1974     1000 ")>
    <InlineData("D3", "D4", "macro00012_p.m2t", "#    1                  30-Apr-1974     1000 ")>
    <InlineData("day 135", "day 30", "macro00012_p.m2t", "#    2                  30-Jan-1975     500 ")>
    Public Sub LogRules(ByVal find As String, ByVal replacement As String, ByVal name As String, ByVal application As String)
        Assert.Equal(1, Run("run.bin", find, replacement))
        Assert.Contains(application, Lines(name))
    End Sub

End Class
