' Receives SMS events as a COM-visible ISMSReceiver and appends each one as a labelled text record
' to a log file beside the executing assembly. Each method gets its own file handle, writes a
' header line and then the record, and closes the handle. It returns 0 on success, or the VB error
' number if any step fails. Calls share no state.
Imports SMSReceiverLib

''' <summary>
''' The COM identity comes from the constants below; changing them breaks COM clients registered
''' against the old identity.
''' </summary>
<ComClass(Example.ClassId, Example.InterfaceId, Example.EventsId)>  Public Class Example
Implements ISMSReceiver

    Public Const ClassId As String = "CF4C4D03-58BE-4D23-A01E-251373374644"
    Public Const InterfaceId As String = "9947D455-F768-4332-B470-D15DE87BEC02"
    Public Const EventsId As String = "8CEC000B-1684-4831-8F0B-794BC3C81C4E"

#Region "ISMSReceiver Members"

    Public Function ProcessDeliveryReceipt(ByVal sDestinationAddress As String, ByVal sSourceAddress As String, ByVal sSourceSubstitute As String, ByVal sRawReceip As String, ByVal lOriginalMessageID As Integer, ByVal sOriginalMessageStatus As String, ByVal dtOriginalMessageSubmitDate As Date, ByVal dtOriginalMessageSentDate As Date, ByVal dtOriginalMessageReceiptDate As Date, ByVal sOriginalMessageText As String) As Integer Implements SMSReceiverLib.ISMSReceiver.ProcessDeliveryReceipt
        On Error GoTo EH

        ' FreeFile returns a handle number not currently in use, so each call writes through its
        ' own handle.
        Dim hFile As Integer = FreeFile()

        ' The log path is the assembly's full path with a suffix, so C:\Plugins\Example.dll
        ' becomes "C:\Plugins\Example.dll - SMSDeliveryReceipt.txt". Append mode creates the file
        ' if it is missing and keeps earlier records.
        FileOpen(hFile, Reflection.Assembly.GetExecutingAssembly.Location & " - SMSDeliveryReceipt.txt", OpenMode.Append)

        Dim sMessage As String
        ' The & operator converts the integer ID and the three dates to strings using the current
        ' culture's format.
        sMessage = "Destination = " & sDestinationAddress & _
                    vbCrLf & "Source = " & sSourceAddress & _
                    vbCrLf & "Substitute text for Source Number = " & sSourceSubstitute & _
                    vbCrLf & "Raw Receipt text = " & sRawReceip & _
                    vbCrLf & "Original Message Text = " & sOriginalMessageText & _
                    vbCrLf & "Original Message ID = " & lOriginalMessageID & _
                    vbCrLf & "Original Message Status = " & sOriginalMessageStatus & _
                    vbCrLf & "Original Message Submit Date = " & dtOriginalMessageSubmitDate & _
                    vbCrLf & "Original Message Sent Date = " & dtOriginalMessageSentDate & _
                    vbCrLf & "Original Message Receipt Date = " & dtOriginalMessageReceiptDate & _
                    vbCrLf


        ' The header's trailing vbCrLf plus PrintLine's own line end leaves one blank line before
        ' the record.
        PrintLine(hFile, "File created by dalderel SMS Inbound Plug-in example for .NET" & vbCrLf)
        PrintLine(hFile, sMessage)



        FileClose(hFile)

        Return 0
EH:
        ' Reached by any runtime error after On Error, so failures go back to the caller as a
        ' nonzero code instead of an exception.
        Return Err.Number
    End Function

    Public Function ProcessInboundMessage(ByVal sDestinationAddress As String, ByVal sSourceAddress As String, ByVal sSourceSubstitute As String, ByVal sMessage As String) As Integer Implements SMSReceiverLib.ISMSReceiver.ProcessInboundMessage
        On Error GoTo EH

        Dim hFile As Integer = FreeFile()

        ' Uses the same path scheme as delivery receipts but writes to a separate file.
        FileOpen(hFile, Reflection.Assembly.GetExecutingAssembly.Location & " - SMSMessage.txt", OpenMode.Append)

        Dim sMsg As String
        sMsg = "Destination Number = " & sDestinationAddress & _
                vbCrLf & "Source Number = " & sSourceAddress & _
                vbCrLf & "Substitute text for Source Number = " & sSourceSubstitute & _
                vbCrLf & "Message Text:" & vbCrLf & sMessage & vbCrLf

        PrintLine(hFile, "File created by dalderel SMS Inbound Plug-in example for .NET")
        ' PrintLine with no text writes the blank line that the receipt method gets from an
        ' embedded vbCrLf.
        PrintLine(hFile)
        PrintLine(hFile, sMsg)

        FileClose(hFile)

        Return 0
EH:
        Return Err.Number
    End Function

#End Region

End Class
