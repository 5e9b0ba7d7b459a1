''' <summary>
''' A plain stand-in for the MACRO model, which can't be had here; it simulates nothing. Given a
''' folder, it writes there run.log and run.bin as a MACRO run leaves them, so that M2T has a run
''' to convert: hourly records over ten years from 1975, column 1 (drainage) and column 18
''' (pesticide flux) computed from the time.
''' </summary>
Public Module Macro

    Const FirstYear As Integer = 1975
    Const Years As Integer = 10
    Const RecordLength As Integer = 80

    Function Main(ByVal args As String()) As Integer
        WriteRun(args(0))
        Return 0
    End Function

    Public Sub WriteRun(ByVal folder As String)
        Dim output As String = Path.Combine(Path.GetFullPath(folder), "output")
        Directory.CreateDirectory(output)
        File.WriteAllLines(Path.Combine(folder, "run.log"), {
            "Compound : Stubazin",
            "Crop : Winter cereals",
            "Type of compound : parent",
            "Scenario : D3 Vredepeel",
            "Surface water",
            "Run ID : 12",
            "Simulation period from year " & FirstYear & " to " & (FirstYear + Years - 1),
            "Output file : " & Path.Combine(output, "run.bin"),
            "Method of application : Spray to soil",
            "Number of applications : 2",
            "----------------------------------------",
            "Application 1 : 1000 g/ha on day 120",
            "Application 2 : 500 g/ha on day 135"})

        ' Times are in minutes at the end of each hour; day 1 is 1 January of year 1.
        Dim start As Integer = CInt((New DateTime(FirstYear, 1, 1) - DateTime.MinValue).TotalMinutes) + 1440
        Dim records As Integer = CInt((New DateTime(FirstYear + Years, 1, 1) - New DateTime(FirstYear, 1, 1)).TotalHours)
        Using writer As New BinaryWriter(File.Create(Path.Combine(folder, "run.bin")))
            writer.Write(records)
            writer.Write(RecordLength)
            writer.Write(New Byte(RecordLength - 9) {})
            For k As Integer = 1 To records
                Dim time As Integer = start + 60 * k
                Dim drainage As Single = CSng((time \ 60) Mod 24) / 100
                writer.Write(time)
                For column As Integer = 1 To RecordLength \ 4 - 1
                    writer.Write(If(column = 1, drainage, If(column = 18, drainage / 1000, 0.0F)))
                Next
            Next
        End Using
    End Sub

End Module
