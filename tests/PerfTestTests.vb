' Runs PerfTest.Main as the program is started, each time in a fresh temp folder with Console output captured.
' The tests change the process's current folder and Console, so they stay in this one class, which xunit runs in sequence.
Public Class PerfTestTests
    Private Shared Function Capture(run As Action) As String
        Dim out As New StringWriter()
        Dim old = Console.Out
        Console.SetOut(out)
        Try
            run()
        Finally
            Console.SetOut(old)
        End Try
        Return out.ToString()
    End Function

    Private Shared Function RunMain(ParamArray args() As String) As String
        Directory.SetCurrentDirectory(Directory.CreateTempSubdirectory().FullName)
        Return Capture(Sub() PerfTest.Main(args))
    End Function

    ' Each file holds one XML declaration per write: split it into documents and give each root's elements.
    Private Shared Function Docs(name As String) As String()
        Return File.ReadAllText(name).Split("<?xml", StringSplitOptions.RemoveEmptyEntries).
            Select(Function(d) XDocument.Parse("<?xml" & d).Root).
            Select(Function(r) r.Name.LocalName & ":" & String.Join(",", r.Elements().Select(Function(e) e.Name.LocalName & "=" & e.Value))).
            ToArray()
    End Function

    <Fact>
    Public Sub SerializerWritesTheEmployeeEachTime()
        Assert.Contains("XML Serializing...", RunMain("3"))
        Assert.Equal(Enumerable.Repeat("Employee:ID=1,FirstName=John,LastName=Smith", 3), Docs("data_ser.xml"))
    End Sub

    <Fact>
    Public Sub HandWrittenRunMatchesTheSerializer()
        Assert.Contains("Custom XML Serialization...", RunMain("3"))
        Dim user = Docs("data_user.xml")
        Assert.Equal(3, user.Length)
        Assert.Equal(Docs("data_ser.xml"), user)
    End Sub

    <Fact>
    Public Sub MissingOrNonNumericCountWritesOnce()
        For Each args In {New String() {"abc"}, New String() {}}
            RunMain(args)
            Assert.Single(Docs("data_ser.xml"))
            Assert.Single(Docs("data_user.xml"))
        Next
    End Sub

    <Fact>
    Public Sub TimingsKeepTheirWholeSeconds()
        Dim start As New DateTime(2026, 1, 1)
        Dim out = Capture(Sub() GetType(PerfTest).GetMethod("ShowResults", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).
            Invoke(Nothing, New Object() {start.AddMilliseconds(3500), start.AddMilliseconds(1200), start, 10}))
        Assert.Contains("Serializing took about 3500 ms", out)
        Assert.Contains("Creating the temp Assembly took about 1200 ms", out)
        Assert.Contains("Average writing took about 230 ms", out)
    End Sub
End Class
