Imports System.IO
Imports InboundPluginExampleVBDOTNET
Imports SMSReceiverLib
Imports Xunit

Public Class ExampleTests

    ''' <summary>
    ''' Both log paths are built from the full path of the assembly holding Example plus a fixed
    ''' suffix, so each test expects its log to sit beside that assembly file.
    ''' </summary>
    Private ReadOnly LogPrefix As String = GetType(Example).Assembly.Location

    ' Each record starts with a header line and a blank line; the fields follow.
    Private Shared Sub AssertRecord(ByVal lines As String(), ByVal start As Integer, ByVal fields As String())
        ' Only the end of the header line is checked, so any text before the title does not affect
        ' the result.
        Assert.EndsWith("SMS Inbound Plug-in example for .NET", lines(start))
        Assert.Equal("", lines(start + 1))
        ' Exactly fields.Length lines are compared as a sequence, so a file cut short or a line
        ' out of order fails the check.
        Assert.Equal(fields, lines.Skip(start + 2).Take(fields.Length))
    End Sub

    <Fact>
    Public Sub InboundMessageIsAppendedToLog()
        Dim log As String = LogPrefix & " - SMSMessage.txt"
        Dim plugin As ISMSReceiver = New Example()
        Try
            ' A return value of 0 is treated as success.
            Assert.Equal(0, plugin.ProcessInboundMessage("447700900001", "447700900002", "Alice", "Hello"))
            Assert.Equal(0, plugin.ProcessInboundMessage("447700900001", "447700900003", "Bob", "Second"))
            Dim lines As String() = File.ReadAllLines(log)
            AssertRecord(lines, 0, {"Destination Number = 447700900001", "Source Number = 447700900002", "Substitute text for Source Number = Alice", "Message Text:", "Hello", ""})
            ' The second record starts at index 8 because each inbound record takes 2 header lines
            ' plus 6 field lines.
            AssertRecord(lines, 8, {"Destination Number = 447700900001", "Source Number = 447700900003", "Substitute text for Source Number = Bob", "Message Text:", "Second", ""})
            ' Sixteen lines means two records of 8, which shows the second call appended to the
            ' file rather than replacing it.
            Assert.Equal(16, lines.Length)
        Finally
            ' Deleting the log lets the next run start with no file, which the fixed offsets above
            ' depend on.
            File.Delete(log)
        End Try
    End Sub

    <Fact>
    Public Sub DeliveryReceiptIsAppendedToLog()
        Dim log As String = LogPrefix & " - SMSDeliveryReceipt.txt"
        Dim plugin As ISMSReceiver = New Example()
        Dim submitted As New Date(2026, 12, 15, 10, 0, 0)
        Try
            Assert.Equal(0, plugin.ProcessDeliveryReceipt("447700900002", "447700900001", "Alice", "id:7 stat:DELIVRD", 7, "DELIVRD", submitted, submitted.AddMinutes(1), submitted.AddMinutes(2), "Hello"))
            Assert.Equal(0, plugin.ProcessDeliveryReceipt("447700900002", "447700900001", "Alice", "id:8 stat:UNDELIV", 8, "UNDELIV", submitted, submitted, submitted, "Again"))
            Dim lines As String() = File.ReadAllLines(log)
            ' The expected date lines use the current culture's default Date-to-string conversion.
            AssertRecord(lines, 0, {"Destination = 447700900002", "Source = 447700900001", "Substitute text for Source Number = Alice",
                                    "Raw Receipt text = id:7 stat:DELIVRD", "Original Message Text = Hello", "Original Message ID = 7",
                                    "Original Message Status = DELIVRD", "Original Message Submit Date = " & submitted,
                                    "Original Message Sent Date = " & submitted.AddMinutes(1), "Original Message Receipt Date = " & submitted.AddMinutes(2), ""})
            ' Each receipt record takes 2 + 11 = 13 lines, so the second one starts at 13.
            AssertRecord(lines, 13, {"Destination = 447700900002"})
            ' Index 20 is 13 + 2 + 5, the sixth field of the second record.
            Assert.Equal("Original Message ID = 8", lines(20))
        Finally
            File.Delete(log)
        End Try
    End Sub

    <Fact>
    Public Sub LogThatCannotBeOpenedReturnsErrorNumber()
        Dim plugin As ISMSReceiver = New Example()
        ' A directory standing at the log's path cannot be opened for append.
        Dim logs As String() = {LogPrefix & " - SMSMessage.txt", LogPrefix & " - SMSDeliveryReceipt.txt"}
        Array.ForEach(logs, Sub(log) Directory.CreateDirectory(log))
        Try
            ' The test expects a nonzero code, not an exception, when the log cannot be opened.
            Assert.NotEqual(0, plugin.ProcessInboundMessage("447700900001", "447700900002", "Alice", "Hello"))
            Assert.NotEqual(0, plugin.ProcessDeliveryReceipt("447700900002", "447700900001", "Alice", "id:7", 7, "DELIVRD", Date.Now, Date.Now, Date.Now, "Hello"))
        Finally
            ' Directory.Delete only succeeds while the directories are still empty.
            Array.ForEach(logs, Sub(log) Directory.Delete(log))
        End Try
    End Sub

End Class
