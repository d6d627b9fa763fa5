' Uploads one table's pending rows to the hub as a multipart form POST and records the result.
' Curl2Hub drives the whole path. A DataCollector reads the CSV rows and stream metadata, the URL
' is built from the project ID and API key in settings, and the body is written part by part.
' After a response, a DataWriter stores the newest record time and the server reply under the sync
' ID. Failures while waiting for or handling the response are logged and mailed, not thrown.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Mail

Public Class cURLPush

    Private _TableName As String = ""

    ''' <summary>
    ''' This class collects data from the SQL Database which are new and uploads a file to the RALVEDOR Hub via cURL. Logging is done in the Windows Application Event Log.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal TableName As String)

        _TableName = TableName

    End Sub

    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal Value As String)
            _TableName = Value
        End Set
    End Property


    ''' <summary>
    ''' SetPushRecords runs before SetStreamMetadata. The project ID, file name and template ID used
    ''' below all come from the second call.
    ''' </summary>
    Public Sub Curl2Hub()

        Dim objDataCollector As DataCollector = New DataCollector()
        objDataCollector.SetPushRecords(TableName)
        objDataCollector.SetStreamMetadata(TableName)

        ' The <projectID> placeholder in the configured hub URL is replaced by the loaded project
        ' ID, and the API key goes in the query string.
        Dim URL As String = My.Settings.RALVEDORHubURL.Replace("<projectID>", objDataCollector.ProjectID) & "upload_logger_data.json?api_key=" & My.Settings.APIKey

        ' The hex form of the current tick count gives a boundary that differs between calls.
        Dim strBoundary As String = "----------------------------" & DateTime.Now.Ticks.ToString("x")

        Dim BoundaryBytes As Byte() = System.Text.Encoding.ASCII.GetBytes("--" & strBoundary & Environment.NewLine)
        Dim EndBoundaryBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(Environment.NewLine & "--" & strBoundary & Environment.NewLine)
        ' The logged URL is cut at api_key= and given a mask, so the key itself never reaches the
        ' event log.
        EventLog.WriteEntry("RALVEDOR Hub Push Service", String.Format("Uploading {0} to {1}", objDataCollector.FileName, URL.Substring(0, URL.LastIndexOf("api_key=")) & "api_key=********"))

        ' Use TLS 1.0 or later
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls

        ' Create the request.
        Dim request As HttpWebRequest = WebRequest.Create(New System.Uri(URL, UriKind.Absolute))
        ' The protocol choice above is set on ServicePointManager, so it applies to the whole
        ' process. Timeout is in milliseconds.
        request.Timeout = My.Settings.HubTimeout
        request.Method = "POST"
        request.AllowAutoRedirect = True
        request.KeepAlive = True
        request.Credentials = CredentialCache.DefaultCredentials

        request.ContentType = "multipart/form-data; boundary=" & strBoundary

        ' Errors from here up to the Try block reach the caller without being logged or mailed.
        Dim RequestStream As Stream = request.GetRequestStream()

        RequestStream.Write(BoundaryBytes, 0, BoundaryBytes.Length)

        ' The file part is named datafile and carries the file name loaded from the metadata.
        Dim strPostHeader As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & Environment.NewLine & "Content-Type: {2}" & Environment.NewLine & Environment.NewLine
        Dim strPostValue As String = String.Format(strPostHeader, "datafile", objDataCollector.FileName, "application/octet-stream")
        Dim PostValueBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(strPostValue)
        RequestStream.Write(PostValueBytes, 0, PostValueBytes.Length)

        Dim buffer As Byte() = New Byte(4095) {}
        Dim bytesRead As Integer = 0

        ' The CSV is encoded with Encoding.Default, while the part headers use UTF-8 and the
        ' boundaries use ASCII.
        Dim ms As New System.IO.MemoryStream(System.Text.Encoding.Default.GetBytes(objDataCollector.PushRecords.ToString))
        ms.Seek(0, IO.SeekOrigin.Begin)

        ' Stream to buffer
        While InlineAssignHelper(bytesRead, ms.Read(buffer, 0, buffer.Length)) <> 0
            ' Copies the CSV in chunks of up to 4096 bytes until Read returns 0.
            RequestStream.Write(buffer, 0, bytesRead)
        End While

        ms.Close()
        ' This boundary closes the file part and opens the data_template_id part that follows.
        RequestStream.Write(EndBoundaryBytes, 0, EndBoundaryBytes.Length)


        Dim postHeader =
        "Content-Disposition: form-data; name=""{0}""" & Environment.NewLine & Environment.NewLine & "{1}"
        Dim postHeaderString As String = String.Format(postHeader, "data_template_id", objDataCollector.DataTemplateID.ToString)
        Dim postHeaderBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postHeaderString)
        RequestStream.Write(postHeaderBytes, 0, postHeaderBytes.Length)


        ' The -- after the boundary marks the end of the whole multipart body.
        Dim trailer As Byte() = System.Text.Encoding.ASCII.GetBytes(Environment.NewLine & "--" & strBoundary & "--" & Environment.NewLine)
        RequestStream.Write(trailer, 0, trailer.Length)
        RequestStream.Close()

        ' Get Response
        Dim Response As WebResponse = Nothing

        Try
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Waiting for response for stream after uploading " & objDataCollector.FileName)
            ' GetResponse also throws on HTTP error statuses, and that case goes to the Catch
            ' below.
            Response = request.GetResponse()
            Dim ResponseStream As Stream = Response.GetResponseStream()
            Dim sr As StreamReader = New StreamReader(ResponseStream)
            Dim ResponseText As String = sr.ReadToEnd
            EventLog.WriteEntry("RALVEDOR Hub Push Service", String.Format("File {0} uploaded, server response is: {1}", objDataCollector.FileName, ResponseText))

            ' update sync.metadata with sync.sequnce
            Dim objDataWriter As DataWriter = New DataWriter(objDataCollector.SyncID)
            ' LastRecordDateTime is the newest first-column time found by SetPushRecords. CStr
            ' formats it in the current culture.
            objDataWriter.UpdateSyncMetadata(TableName, CStr(objDataCollector.LastRecordDateTime), ResponseText)

        Catch ex As Exception
            EventLog.WriteEntry("RALVEDOR Hub Push Service", "Error in cURLPush class - Curl2Hub." + Environment.NewLine + "Error uploading file " & objDataCollector.FileName & ": " + Environment.NewLine + ex.Message.ToString, EventLogEntryType.Error)
            Dim objMail As New SendMail
            objMail.SendServiceMail("RALVEDOR Hub Push Service", "Error in cURLPush class - Curl2Hub." + Environment.NewLine + "Error uploading file " & objDataCollector.FileName & ": " + Environment.NewLine + ex.Message.ToString)

        Finally
            ' The response is closed whether or not the upload succeeded, releasing its stream.
            If Response IsNot Nothing Then
                Response.Close()
                Response = Nothing
            End If
            request = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Assigns value to target and returns it, so the read loop can store the byte count and test
    ''' it in a single While condition.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
