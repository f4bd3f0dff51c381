' Times two ways of writing the same Employee record as XML: XmlSerializer writing to
' data_ser.xml, and hand-written XmlTextWriter calls writing to data_user.xml. Main reads an
' iteration count and runs each benchmark in turn. Each benchmark takes three timestamps and
' passes them to ShowResults, which prints the total time, the setup time and the average time per
' write.
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text

Public Class Employee
    Public ID As Int32
    Public FirstName, LastName As String
End Class

Public Class PerfTest
    Public Shared Sub Main(ByVal args() As String)
        Dim num As Int32 = 1

        Try
            ' A missing, non-numeric or out-of-range first argument is swallowed by the empty
            ' Catch, leaving the count at 1.
            num = Convert.ToInt32(args(0))
        Catch
        End Try

        Console.WriteLine("XML Serializing..." & vbCrLf & ".....")
        RunTheSerializer(num)
        Console.WriteLine("")

        Console.WriteLine("Custom XML Serialization..." & vbCrLf & ".....")
        RunUserCodeToWrite(num)

    End Sub

    Shared Sub RunTheSerializer(ByVal iterations As Int32)
        Dim obj As Employee = InitObject()

        ' open the stream
        Dim writer As New StreamWriter("data_ser.xml")

        ' .NET serialization
        Dim start, endCtor, endTime As DateTime
        start = DateTime.Now
        ' The span from start to endCtor covers only constructing the serializer, which
        ' ShowResults reports under its temp Assembly label.
        Dim ser As New XmlSerializer(GetType(Employee))
        endCtor = DateTime.Now

        Dim i As Int32
        For i = 0 To iterations - 1
            ' Each pass writes a complete document to the same stream, so the file ends up holding
            ' one document per iteration.
            ser.Serialize(writer, obj)
        Next

        endTime = DateTime.Now
        writer.Close()
        ShowResults(endTime, endCtor, start, iterations)
    End Sub

    Shared Sub RunUserCodeToWrite(ByVal iterations As Int32)
        Dim obj As Employee = InitObject()

        ' open the stream
        Dim writer As New XmlTextWriter("data_user.xml", Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        Dim start, endCtor, endTime As DateTime
        'perform the serialiation manually
        start = DateTime.Now
        ' There is no setup step here, so endCtor follows start at once and the reported setup
        ' time is near zero.
        endCtor = DateTime.Now

        Dim i As Int32
        For i = 0 To iterations - 1
            writer.WriteStartDocument()
            writer.WriteStartElement("Employee")
            ' These namespace declarations match the root attributes XmlSerializer writes by
            ' default, which keeps the two outputs comparable.
            writer.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
            writer.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            writer.WriteElementString("ID", obj.ID.ToString())
            writer.WriteElementString("FirstName", obj.FirstName)
            writer.WriteElementString("LastName", obj.LastName)
            ' WriteEndDocument also closes the still-open Employee element.
            writer.WriteEndDocument()
        Next

        endTime = DateTime.Now

        'close the stream
        writer.Close()
        ShowResults(endTime, endCtor, start, iterations)
    End Sub

    Private Shared Function InitObject() As Employee
        Dim emp As New Employee()
        emp.ID = 1
        emp.FirstName = "John"
        emp.LastName = "Smith"
        Return emp
    End Function

    Private Shared Sub ShowResults(ByVal endTime As DateTime, ByVal endCtor As DateTime, ByVal start As DateTime, ByVal iterations As Int32)
        Dim elapsed As TimeSpan = endTime - start
        Console.WriteLine("Serializing took about " & elapsed.TotalMilliseconds & " ms")
        elapsed = endCtor - start
        Console.WriteLine("Creating the temp Assembly took about " & elapsed.TotalMilliseconds & " ms")
        elapsed = endTime - endCtor
        ' For example, with endCtor 20 ms after start, endTime 120 ms after start and 10
        ' iterations, the average is (120 - 20) / 10 = 10 ms. A count of zero gives a non-numeric
        ' average rather than an exception, because the division is floating-point.
        Console.WriteLine("Average writing took about " & (elapsed.TotalMilliseconds / iterations).ToString() & " ms")
    End Sub
End Class
