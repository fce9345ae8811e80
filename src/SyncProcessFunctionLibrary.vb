Imports Microsoft.Win32

Imports System.Web
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Xml


''' <summary>
''' Wraps the sync web API in string-returning calls and converts its JSON-style dictionary
''' responses into flat VFPData XML, "1"/"0" status codes or "id : secret" pairs. The constructor
''' reads registry settings, starts the updater service and picks the base address that every method
''' joins with its route before configuring a new PPSAPIBase with the saved consumer and access
''' tokens. A sync session starts with StartSyncCycle, whose cycle id and secret are passed to the
''' transaction, document and EndSyncCycle calls. UploadDocuments hands off to the chunked upload
''' and GetDocument rebuilds a file chunk by chunk. Each public call catches its own exceptions,
''' logs them through WriteToFile only when debug mode is on, and returns an empty result.
''' </summary>
Public Class SyncProcessFunctionLibrary

    ''' <summary>
    ''' Registry flag read in the constructor; a blank value is treated as "1", which selects the
    ''' development base address.
    ''' </summary>
    Private sDevelopmentMode As String = ""
    ''' <summary>
    ''' Base address prefixed to every route; it stays empty if the constructor throws before the
    ''' address is chosen.
    ''' </summary>
    Private sPPSSync As String = ""
    ''' <summary>
    ''' Set once, before the constructor's Try, so each Catch in the class can test it; only the
    ''' value "1" turns on file logging.
    ''' </summary>
    Private ReadOnly debugmode As String



    Public Sub New()
        ' Read outside the Try so the constructor's own Catch can still decide whether to log.
        debugmode = GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary", "use_debug")
        'Try to restart the related services, because sometimes we get "proccessing instruction" errors
        Dim sysroot As String = String.Empty

        Try


            ' Used only as context in the error log; if the registry value is missing, the
            ' combined path is just the relative "NewSync\Updater" part.
            sysroot = Path.Combine(GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism", "Path"), "NewSync", "Updater")

            'run sc.exe start new_sync_mechanism_updater

            Dim psi As New ProcessStartInfo("sc.exe")
            ' Runs the service control tool to start the updater service and blocks until the tool
            ' exits; the tool's own success or failure is not checked.
            psi.Arguments = "start new_sync_mechanism_updater"
            psi.RedirectStandardOutput = False 'true if you want to capture it
            psi.CreateNoWindow = True
            psi.UseShellExecute = False
            Using p As New Process()
                p.StartInfo = psi
                If p.Start() Then
                    p.WaitForExit()
                End If
            End Using

            ' This runs after the service start, so an exception from sc.exe skips it and leaves
            ' the base address empty for every later request.
            sDevelopmentMode = GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary", "use_development")
            If String.IsNullOrWhiteSpace(sDevelopmentMode) Then sDevelopmentMode = "1"
            ' Any value other than "1" (for example "0") selects the production address.
            If sDevelopmentMode = "1" Then
                sPPSSync = "http://sync-dev.example"
            Else
                sPPSSync = "https://api-sync.example"
            End If
        Catch ex As Exception
            ' The log carries both the path that was built and the exception details, written
            ' under two different log names.
            If debugmode = "1" Then
                Dim mystr As New StringBuilder
                mystr.AppendLine("File trying to Find: " & sysroot)
                mystr.AppendLine("SyncProcessFunctionLibrary Error: " & ex.Message)
                mystr.AppendLine("SyncProcessFunctionLibrary Stack trace: " & ex.StackTrace)
                WriteToFile(mystr.ToString, "SyncProcessFunctionLibrary Error Log - ")
                WriteToFile("Exception = :" & ex.Message.ToString & ":", "constructor")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends a PUT with the last-sync details as form fields and returns "1" when the response's
    ''' success entry is true, otherwise an empty string.
    ''' </summary>
    Public Function UpdateLastSync(ByVal inSerialno As String, ByVal inSyncLastCycle As String, ByVal inSyncLastPC As String, ByVal inSyncLastUser As String, ByVal inSyncLastIP As String, ByVal inTimeZone As String) As String

        UpdateLastSync = ""
        Try
            Dim strReturnCode As String = ""
            ' The serial number is concatenated into the route unencoded, so it must be path-safe.
            Dim sroute As String = "/systems/" & inSerialno & "/registration"
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, "", "", Nothing, "PUT")

            pAPI.SetEndpoint(sPPSSync)
            ' The full address is also given to the constructor, but the endpoint, the tokens and
            ' the route are set again here; every method in the class repeats this sequence before
            ' adding parameters and sending.
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)

            pAPI.SetRoute(sroute)

            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("synclastip", inSyncLastIP)
            dctParams.Add("synclastpc", inSyncLastPC)
            dctParams.Add("synclastuser", inSyncLastUser)
            dctParams.Add("synclastcycle", inSyncLastCycle)
            dctParams.Add("timezone", inTimeZone)

            ' "FORM" makes these parameters the request body; methods using "QUERY" send them in
            ' the address instead.
            pAPI.SetParams(dctParams, "FORM")
            Dim response = pAPI.SendRequest
            ' A response that is not a dictionary leaves the result empty; a dictionary without a
            ' success key throws, which the Catch turns into an empty result too.
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If

            UpdateLastSync = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "updatelastsynclog")
        End Try
    End Function

    ''' <summary>
    ''' Fetches one registration record and flattens its fields into a single VFPData table; an
    ''' empty response gives an empty VFPData document, and any other response without a record
    ''' gives an empty string.
    ''' </summary>
    Public Function GetRegistrationInfo(ByVal inSerialno As String) As String

        GetRegistrationInfo = ""
        Dim xmlString As New StringBuilder
        Dim rsValue As String = ""
        Try
            Dim sroute As String = "/systems/" & inSerialno & "/registration"

            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, "", "", Nothing, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim response = pAPI.SendRequest

            ' And evaluates both checks, so ContainsKey is called late-bound; a failure there is
            ' caught and the method returns an empty string.
            If TypeOf (response) Is Dictionary(Of String, Object) And response.containskey("record") Then


                xmlString.AppendLine("<?xml version=""1.0""?><VFPData>")
                xmlString.AppendLine("<table>")
                ' Each key of the record becomes an element name and its trimmed value the element
                ' text, in the dictionary's iteration order.
                For Each kvp As KeyValuePair(Of String, Object) In response("record")

                    ' Null values become empty elements, so the field still appears in the table
                    ' with no text.
                    If IsNothing(kvp.Value) Then
                        xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(rsValue)).AppendLine()
                    Else
                        xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(kvp.Value)).AppendLine()
                    End If
                Next
                xmlString.AppendLine("</table>")
                xmlString.AppendLine("</VFPData>")
            ElseIf response.count = 0 Then

                ' An empty response dictionary yields the self-closing root so callers can tell
                ' "no data" apart from a failed call, which returns an empty string.
                xmlString.AppendLine("<?xml version=""1.0""?><VFPData/>")
            End If
            ' The result is assigned only at this point, so an exception earlier leaves the empty
            ' string set at the top.
            GetRegistrationInfo = xmlString.ToString

        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "getreginfolog")
        End Try
    End Function

    ''' <summary>
    ''' Opens a sync cycle for a system and returns "cycleid : secretkey" on success, a readable
    ''' error line for known failure codes, or an empty string on a non-dictionary response or an
    ''' exception.
    ''' </summary>
    Public Function StartSyncCycle(ByVal inserialno As String, ByVal inRegFile As String, ByVal inpc_name As String, ByVal inwindows_username As String) As String

        ' The registry path is joined without a separator, so the stored sync_location must end
        ' with a backslash: a value of "X\" yields "X\synccycles". This runs outside the Try, so a
        ' failure here propagates to the caller.
        System.IO.Directory.CreateDirectory(GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary", "sync_location") & "synccycles")


        StartSyncCycle = ""
        Dim inregfile_data = "" ' the data of the regfile. In this case we leave it blank, skipping the automatic population of the data within PPSAPIBase.
        Dim strMessage = ""
        Dim sroute As String = "/systems/" & inserialno & "/start-sync-cycle"
        Try


            ' Serial number and empty regfile data go to the constructor; the regfile itself
            ' travels separately as a query parameter.
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inserialno, inregfile_data, Nothing, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)

            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inserialno)
            dctParams.Add("regfile", inRegFile)
            dctParams.Add("synclastpc", inpc_name)
            dctParams.Add("synclastuser", inwindows_username)

            ' Sent as query-string parameters on a GET request.
            pAPI.SetParams(dctParams, "QUERY")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                If response("success") Then
                    ' Both values come from the record; the " : " separator is the format callers
                    ' must split on to get the cycle id and the secret for the later calls.
                    strMessage = response("record")("sync_cycle_id").ToString & " : " & response("record")("secret_key").ToString
                ElseIf response("message").ToString = "Error1" Then
                    strMessage = "Error : system not found!"
                ElseIf response("message").ToString = "Error2" Then
                    strMessage = "Error : regfile does not match!"
                ElseIf response("message").ToString = "Error3" Then
                    strMessage = "Error : synclastpc does not match!"
                ElseIf response("message").ToString = "Error4" Then
                    strMessage = "Error : synclastuser does not match!"
                Else
                    strMessage = "Error : error"
                End If

            End If
            ' Stays empty when the response is not a dictionary, so an empty string means the
            ' server gave no usable reply.
            StartSyncCycle = strMessage
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "synccyclelog")
        End Try
    End Function


    ''' <summary>
    ''' Fetches the sync family for a system and an action and renders each returned record as its
    ''' own table inside one VFPData document.
    ''' </summary>
    Public Function SyncFamilyInfo(ByVal inSerialno As String, ByVal inAction As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String) As String

        SyncFamilyInfo = ""
        Dim xmlString As New StringBuilder
        Dim rsValue As String = ""
        Try
            ' The action is appended as the last route segment.
            Dim sroute As String = "/systems/" & inSerialno & "/sync-family-info/" & inAction
            ' Unlike the registration calls, this passes the cycle id and secret, so the request
            ' runs inside an open sync cycle.
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim response = pAPI.SendRequest

            ' Requires a "records" list; an empty response gives the self-closing root, and any
            ' other shape gives an empty string.
            If TypeOf (response) Is Dictionary(Of String, Object) And response.containskey("records") Then
                xmlString.AppendLine("<?xml version=""1.0""?><VFPData>")
                ' Each element of records is expected to be a key/value dictionary; one table is
                ' written per element, so two records produce two table blocks.
                For Each kdct As Object In response("records")
                    xmlString.AppendLine("<table>")
                    For Each kvp As KeyValuePair(Of String, Object) In kdct

                        If IsNothing(kvp.Value) Then
                            xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(rsValue)).AppendLine()
                        Else
                            xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(kvp.Value)).AppendLine()
                        End If
                    Next
                    xmlString.AppendLine("</table>")
                Next

                xmlString.AppendLine("</VFPData>")
            ElseIf response.count = 0 Then

                xmlString.AppendLine("<?xml version=""1.0""?><VFPData/>")
            End If
            ' The XML is built as plain text, so keys are used directly as element names.
            SyncFamilyInfo = xmlString.ToString




        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "syncfamilylog")
        End Try
    End Function

    ''' <summary>
    ''' Posts one transaction payload as form data within a sync cycle and returns "1" only when the
    ''' server reports success.
    ''' </summary>
    Public Function UploadTransactions(ByVal inSerialno As String, ByVal intransaction As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String) As String

        UploadTransactions = ""
        Dim strReturnCode As String = ""
        Dim sroute As String = "/systems/" & inSerialno & "/sync/transactions"
        Try
            ' Cycle id and secret go to the constructor, tying the upload to the cycle opened by
            ' StartSyncCycle.
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "POST")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inSerialno)
            ' The transaction text is sent as one form field next to the serial number.
            dctParams.Add("ppstransaction", intransaction)
            pAPI.SetParams(dctParams, "FORM")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                ' Success is converted late-bound to Boolean, so a missing key throws and the
                ' Catch leaves the result empty.
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If
            UploadTransactions = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "uploadtranslog")
        End Try
    End Function


    ''' <summary>
    ''' Create a Document Transaction and Document in sync using this document. When documents are to be chunked, call the UploadDocumentChunks function
    ''' </summary>
    ''' <param name="inSerialNo"></param>
    ''' <param name="inReceiverID"></param>
    ''' <param name="intransaction">XML of the current document-transaction to upload</param>
    ''' <param name="inSyncCycleID"></param>
    ''' <param name="inSyncSecret"></param>
    ''' <param name="strMimeType">The mimetype of the file to be uploaded on sync will be provided by the calling application</param>
    ''' <param name="strPPSDocumentsPath">Path set in the registry that holds all System Documents</param>
    ''' <param name="strDocumentPath">Relative path of the the document to be chunked and uploaded to sync</param>
    ''' <param name="strDoChunking">1 for TRUE and 0 for False</param>
    ''' <returns></returns>
    Public Function UploadDocuments(ByVal inSerialNo As String, ByVal inReceiverID As String, ByVal intransaction As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal strMimeType As String = Nothing, Optional ByVal strPPSDocumentsPath As String = Nothing, Optional ByVal strDocumentPath As String = Nothing, Optional ByVal strDoChunking As String = "0") As String

        ' Returns "1" for an upload that needs no chunks, the result of UploadDocumentChunks when
        ' chunking is requested, and an empty string otherwise or on any exception.
        Dim strReturnCode As String = ""

        Try
            ' The receiver id is part of the route, so the document transaction is created for
            ' that one receiver.
            Dim sroute As String = String.Format("/systems/{0}/sync/{1}/document-transactions", inSerialNo, inReceiverID)
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialNo, inSyncCycleID, inSyncSecret, "POST")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inSerialNo)
            dctParams.Add("ppstransaction", intransaction)
            pAPI.SetParams(dctParams, "FORM")
            ' This first call only registers the document transaction; file bytes are sent later
            ' by UploadDocumentChunks.
            Dim documentTransactionResponse = pAPI.SendRequest

            If TypeOf (documentTransactionResponse) Is Dictionary(Of String, Object) Then
                Dim responseData As Dictionary(Of String, Object) = documentTransactionResponse
                Dim result As Boolean = False
                If responseData.ContainsKey("success") Then
                    ' The success value is parsed from its text form, so "True" or "true" count as
                    ' true; a null or unparsable value leaves the result empty.
                    If Boolean.TryParse(responseData("success")?.ToString(), result) Then
                        If result Then
                            ' A success-only reply has exactly one key, which the server returns
                            ' for empty files, so nothing is left to upload.
                            If responseData.Count = 1 Then
                                'cater for empty files. the response is {"success": true} for this case.
                                strReturnCode = "1"
                            Else
                                ' A reply with more keys but no dictionary record falls through
                                ' and returns an empty string.
                                If TypeOf (responseData("record")) Is Dictionary(Of String, Object) Then
                                    ' Only the exact text "1" turns chunking on; any other value
                                    ' counts as a plain upload.
                                    If strDoChunking = "1" Then
                                        Dim record As Dictionary(Of String, Object) = responseData("record")

                                        ' The record id names the new document in the chunk,
                                        ' cancel and enable routes; the chunk method's result is
                                        ' returned as is.
                                        Return UploadDocumentChunks(inSerialNo, inReceiverID, record("id")?.ToString, strMimeType, strPPSDocumentsPath, strDocumentPath, inSyncCycleID, inSyncSecret)
                                    Else
                                        Return "1"
                                    End If
                                End If
                            End If
                        Else
                            ' Success parsed as false gives an empty result, the same as every
                            ' other failure path here.
                            strReturnCode = ""
                        End If
                    End If
                End If
            End If

        Catch ex As System.Exception
            ' Clearing the code keeps the failure result empty however far the steps got.
            strReturnCode = ""

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "uploaddocslog")
        End Try
        ' Reached for every path that did not return early inside the success branch.
        Return strReturnCode
    End Function

    ''' <summary>
    ''' Streams a local file to the server in chunks of up to 1 MB, then enables the document; on a
    ''' rejected chunk it cancels the document instead. Returns "1" only when enable succeeds, "0"
    ''' when a chunk or the enable step fails, and an empty string on an exception.
    ''' </summary>
    Private Function UploadDocumentChunks(ByVal strSerialNo As String, ByVal strReceiverID As String,
        ByVal strDocumentID As String, ByVal strMimeType As String, ByVal strPPSDocumentsPath As String,
        ByVal strDocumentPath As String, ByVal strSyncCycleID As String, ByVal strSyncSecret As String) As String

        'From the response of the first upload - success : true record : dictionary - the keys being id, filename, mimet_type, chunk_size, file_size
        Dim strReturnCode As String = ""
        ' Starts true and is cleared only when a chunk reply says success is false; it decides
        ' between enable and the "0" result.
        Dim UploadSuccess As Boolean = True
        Try
            ' One request object is reused for every chunk; only its range headers and binary body
            ' change between sends.
            Dim pAPI As New PPSAPIBase(sPPSSync & String.Format("/systems/{0}/receiver/{1}/documents/{2}/chunk", strSerialNo, strReceiverID, strDocumentID), strSerialNo, strSyncCycleID, strSyncSecret, "POST")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(String.Format("/systems/{0}/receiver/{1}/documents/{2}/chunk", strSerialNo, strReceiverID, strDocumentID))
            ' The caller's MIME type is used as the content type of every chunk request.
            pAPI.SetContentType(strMimeType)
            ' 1048576 bytes is 1024 × 1024, the largest number of bytes read per request.
            Const CHUNK_LIMIT As Integer = 1048576 '1MB chunk size
            ' A VB array bound is the upper index, so this buffer holds CHUNK_LIMIT + 1 bytes;
            ' only the first CHUNK_LIMIT are filled by each read.
            Dim chunk(CHUNK_LIMIT) As Byte

            ' The file is found by joining the documents root with the relative path given by the
            ' caller.
            Using docStream As Stream = System.IO.File.OpenRead(Path.Combine(strPPSDocumentsPath, strDocumentPath))

                ' The outer loop runs while unread bytes remain; the inner loop normally consumes
                ' the whole file, so this usually makes one pass.
                While docStream.Position < docStream.Length
                    Dim startbyte As Integer = docStream.Position
                    ' The countdown starts at the full file length and is reduced by each read.
                    Dim remaining As Integer = docStream.Length
                    Dim read As Integer = 0

                    While remaining > 0
                        ' For a 2,621,440-byte file the reads are 1,048,576, 1,048,576 and 524,288
                        ' bytes, taking remaining from 2,621,440 to 1,572,864 to 524,288 to 0.
                        read = docStream.Read(chunk, 0, Math.Min(remaining, CHUNK_LIMIT))
                        ' For that file the header pairs are (0, 1048576), (1048576, 2097152) and
                        ' (2097152, 2621440); the end value is start plus the bytes just read.
                        pAPI.AddRangeHeaders(startbyte, startbyte + read)
                        pAPI.SetBinaryParameter(chunk)
                        Dim response = pAPI.SendRequest
                        If TypeOf (response) Is Dictionary(Of String, Object) Then
                            Dim responseData As Dictionary(Of String, Object) = response

                            Dim result As Boolean = False

                            ' A reply whose success cannot be parsed is treated as accepted and
                            ' the loop moves to the next chunk.
                            If Boolean.TryParse(responseData("success")?.ToString(), result) Then
                                If Not result Then
                                    If debugmode = "1" Then WriteToFile("Warning = : " & "Could not upload one of the document chunks. Exiting program...", "uploaddocchunkslog")
                                    ' Marks the failure so the outer loop stops and the enable
                                    ' call is skipped.
                                    strReturnCode = "0"
                                    UploadSuccess = False

                                    'Call /systems/<system serial no>/receiver/<receiver id>/documents/<document transaction ID>/cancel
                                    Dim cancel_API As New PPSAPIBase(sPPSSync & String.Format("/systems/{0}/receiver/{1}/documents/{2}/cancel", strSerialNo, strReceiverID, strDocumentID), strSerialNo, strSyncCycleID, strSyncSecret, "PUT")
                                    cancel_API.SetEndpoint(sPPSSync)
                                    cancel_API.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
                                    cancel_API.SetRoute(String.Format("/systems/{0}/receiver/{1}/documents/{2}/cancel", strSerialNo, strReceiverID, strDocumentID))
                                    ' The cancel reply is not checked; the method returns "0"
                                    ' either way.
                                    cancel_API.SendRequest()
                                    ' Leaves only the inner loop; the check after it then leaves
                                    ' the outer loop.
                                    Exit While
                                End If
                            End If
                        End If

                        ' The next range starts where the stream now stands, right after the bytes
                        ' just sent.
                        startbyte = docStream.Position
                        remaining -= read
                    End While

                    ' Propagates the chunk failure from the inner loop out of the outer loop.
                    If Not UploadSuccess Then
                        Exit While
                    End If
                End While


            End Using

            ' The enable call runs only after every chunk was accepted, so the document is
            ' switched on only when complete.
            If UploadSuccess Then
                Dim pAPIComplete As New PPSAPIBase(sPPSSync & String.Format("/systems/{0}/receiver/{1}/documents/{2}/enable", strSerialNo, strReceiverID, strDocumentID), strSerialNo, strSyncCycleID, strSyncSecret, "PUT")
                pAPIComplete.SetEndpoint(sPPSSync)
                pAPIComplete.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
                pAPIComplete.SetRoute(String.Format("/systems/{0}/receiver/{1}/documents/{2}/enable", strSerialNo, strReceiverID, strDocumentID))
                Dim APICResponse = pAPIComplete.SendRequest
                If TypeOf (APICResponse) Is Dictionary(Of String, Object) Then
                    Dim responseData As Dictionary(Of String, Object) = APICResponse
                    Dim result As Boolean = False
                    If responseData.ContainsKey("success") Then
                        ' Only a parsable true success value gives "1"; any other enable reply
                        ' gives "0".
                        If Boolean.TryParse(responseData("success"), result) Then
                            If result Then
                                Return "1"
                            End If
                        End If
                    End If
                End If
                ' Reached when the enable reply is not a dictionary, lacks success, or does not
                ' report true.
                Return "0"
            Else
                Return "0"
            End If
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = : " & ex.Message.ToString & ":", "uploaddocchunkslog")

            ' An exception, for example a missing file, gives an empty string rather than "0", so
            ' callers can tell it apart from a rejected upload.
            strReturnCode = ""
            Return strReturnCode
        End Try
        Return strReturnCode
    End Function

    ''' <summary>
    ''' Downloads pending transactions, at most inRecordLimit of them, renders them as VFPData XML
    ''' with one table per record, and returns that XML encrypted by AESZEncrypt.
    ''' </summary>
    Public Function DownloadTransactions(ByVal inSerialno As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal inRecordLimit As String = "400") As String
        DownloadTransactions = ""
        ' Created before the Try; the encryption is the last step, so on any exception the method
        ' returns the empty string unencrypted.
        Dim objAESEncrypt = New AESEncrypt
        Dim strTValue As String = ""
        Dim xmlString As New StringBuilder
        Dim sroute As String = "/systems/" & inSerialno & "/sync/transactions"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            ' The limit is sent as a query parameter; its default of "400" is used when the caller
            ' omits it.
            dctParams.Add("recordlimit", inRecordLimit)
            pAPI.SetParams(dctParams, "QUERY")
            Dim response = pAPI.SendRequest
            ' The same three outcomes as the other XML builders: a records list gives tables, an
            ' empty response gives the self-closing root, anything else an empty body.
            If TypeOf (response) Is Dictionary(Of String, Object) And response.containskey("records") Then


                xmlString.AppendLine("<?xml version=""1.0""?><VFPData>")
                For Each kdct As Object In response("records")
                    xmlString.AppendLine("<table>")
                    For Each kvp As KeyValuePair(Of String, Object) In kdct

                        If IsNothing(kvp.Value) Then
                            ' Null field values become empty elements so every table keeps the
                            ' same element names.
                            xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(strTValue)).AppendLine()
                        Else
                            xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(kvp.Value)).AppendLine()
                        End If
                    Next
                    xmlString.AppendLine("</table>")
                Next

                xmlString.AppendLine("</VFPData>")
            ElseIf response.count = 0 Then

                xmlString.AppendLine("<?xml version=""1.0""?><VFPData/>")
            End If
            DownloadTransactions = xmlString.ToString
            ' Even an empty XML body is passed through encryption, so callers receive encrypted
            ' text on any successful response.
            DownloadTransactions = objAESEncrypt.AESZEncrypt(DownloadTransactions)

        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "downloadtranslog")
        End Try
    End Function

    ''' <summary>
    ''' Same flow as DownloadTransactions, but lists pending document transactions; the XML is
    ''' encrypted before it is returned.
    ''' </summary>
    Public Function DownloadDocuments(ByVal inSerialno As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal inRecordLimit As String = "400") As String
        DownloadDocuments = ""
        Dim objAESEncrypt = New AESEncrypt
        Dim strTValue As String = ""
        Dim xmlString As New StringBuilder
        ' Only the route differs from DownloadTransactions; parameters, XML shape and encryption
        ' are the same.
        Dim sroute As String = "/systems/" & inSerialno & "/sync/document-transactions"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("recordlimit", inRecordLimit)
            pAPI.SetParams(dctParams, "QUERY")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) And response.containskey("records") Then


                xmlString.AppendLine("<?xml version=""1.0""?><VFPData>")
                For Each kdct As Object In response("records")
                    xmlString.AppendLine("<table>")
                    For Each kvp As KeyValuePair(Of String, Object) In kdct

                        If IsNothing(kvp.Value) Then
                            xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(strTValue)).AppendLine()
                        Else
                            xmlString.AppendFormat("<{0}>{1}</{0}>", kvp.Key, Trim(kvp.Value)).AppendLine()
                        End If
                    Next
                    xmlString.AppendLine("</table>")
                Next

                xmlString.AppendLine("</VFPData>")
            ElseIf response.count = 0 Then

                xmlString.AppendLine("<?xml version=""1.0""?><VFPData/>")
            End If
            DownloadDocuments = xmlString.ToString
            ' The encrypted text is what callers decode before parsing; on an exception they get
            ' an empty string instead.
            DownloadDocuments = objAESEncrypt.AESZEncrypt(DownloadDocuments)
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "downloaddocslog")
        End Try
    End Function

    ''' <summary>
    ''' Sends a PUT asking the server to reassign one downloaded transaction from a sending system,
    ''' identified by its unique id; returns "1" on reported success.
    ''' </summary>
    Public Function ReassignDownloadedTransaction(ByVal inSerialno As String, ByVal inSendingSerialno As String, ByVal inUniqueID As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal inUseID As Integer = 0) As String
        ReassignDownloadedTransaction = ""
        Dim strReturnCode As String = ""
        ' The receiving serial and the sending serial are both path segments of the route.
        Dim sroute As String = "/systems/" & inSerialno & "/sending/" & inSendingSerialno & "/reassign-sync-transaction"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "PUT")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inSerialno)
            dctParams.Add("uniqueid", inUniqueID)
            ' useid is an Integer; the default 0 is sent when the caller omits it.
            dctParams.Add("useid", inUseID)
            pAPI.SetParams(dctParams, "FORM")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                ' A missing success key throws and ends in the Catch, giving an empty string.
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If
            ReassignDownloadedTransaction = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "downloadtranslog")
        End Try
    End Function

    ''' <summary>
    ''' Same request as ReassignDownloadedTransaction, but against the update route; returns "1"
    ''' when the server reports success.
    ''' </summary>
    Public Function UpdateDownloadedTransaction(ByVal inSerialno As String, ByVal inSendingSerialno As String, ByVal inUniqueID As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal inUseID As Integer = 0) As String
        UpdateDownloadedTransaction = ""
        Dim strReturnCode As String = ""
        ' Only this route segment differs from the reassign call, so both share parameters and
        ' result handling.
        Dim sroute As String = "/systems/" & inSerialno & "/sending/" & inSendingSerialno & "/update-sync-transaction"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "PUT")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inSerialno)
            dctParams.Add("uniqueid", inUniqueID)
            dctParams.Add("useid", inUseID)
            pAPI.SetParams(dctParams, "FORM")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If
            UpdateDownloadedTransaction = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "downloadtranslog")
        End Try
    End Function

    ''' <summary>
    ''' Reassigns one downloaded document transaction from a sending system; the document
    ''' counterpart of ReassignDownloadedTransaction.
    ''' </summary>
    Public Function ReassignDownloadedDocument(ByVal inSerialno As String, ByVal inSendingSerialno As String, ByVal inUniqueID As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal inUseId As Integer = 0) As String
        ReassignDownloadedDocument = ""
        Dim strReturnCode As String = ""
        ' Targets the document-transaction route; form fields and the "1" success code match the
        ' transaction variant.
        Dim sroute As String = "/systems/" & inSerialno & "/sending/" & inSendingSerialno & "/reassign-document-transaction"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "PUT")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inSerialno)
            dctParams.Add("uniqueid", inUniqueID)
            dctParams.Add("useid", inUseId)
            pAPI.SetParams(dctParams, "FORM")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If
            ReassignDownloadedDocument = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "downloaddocslog")
        End Try
    End Function

    ''' <summary>
    ''' Updates one downloaded document transaction; same parameters and "1" success code as the
    ''' other update and reassign calls.
    ''' </summary>
    Public Function UpdateDownloadedDocument(ByVal inSerialno As String, ByVal inSendingSerialno As String, ByVal inUniqueID As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String, Optional ByVal inUseId As Integer = 0) As String
        UpdateDownloadedDocument = ""
        Dim strReturnCode As String = ""
        ' Document counterpart of the update-sync-transaction route.
        Dim sroute As String = "/systems/" & inSerialno & "/sending/" & inSendingSerialno & "/update-document-transaction"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "PUT")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("serialno", inSerialno)
            dctParams.Add("uniqueid", inUniqueID)
            dctParams.Add("useid", inUseId)
            pAPI.SetParams(dctParams, "FORM")
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If
            UpdateDownloadedDocument = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "downloaddocslog")
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a document locally from its XML description, downloading it in ranges of chunk_size
    ''' bytes; returns "1" when every range arrived, "0" when a range came back empty, and an empty
    ''' string on an exception before or around the download.
    ''' </summary>
    Public Function GetDocument(ByVal strDocumentTransactionID As String, ByVal strPPSDocumentPath As String,
ByVal strXMLFileData As String, ByVal strSendingID As String, ByVal strReceiverID As String, ByVal strSyncCycleID As String,
ByVal strSyncSecret As String) As String
        Dim strReturnCode As String = ""

        Try
            ' The XML holds a single VFPData table whose fields become dictionary keys; a missing
            ' key below throws and ends with an empty result.
            Dim dctCreationParameters As Dictionary(Of String, String) = XMLToDictionary(strXMLFileData)

            Dim strName As String = dctCreationParameters("name") 'From the Dictionary the name of the document to be created here.
            Dim strFilePath As String = dctCreationParameters("file_path") ' The relative location of where the document will be created.
            Dim strMimeType As String = dctCreationParameters("mime_type") ' The mimetype set for the document as it was uploaded.
            ' Integer.Parse throws on a blank or non-numeric size, which also lands in the outer
            ' Catch.
            Dim intChunkSize As Integer = Integer.Parse(dctCreationParameters("chunk_size")) 'The number of bytes to download and create the file.
            Dim intFileSize As Integer = Integer.Parse(dctCreationParameters("file_size")) 'The total size of the file to be created.

            ' The relative folder and the name both come from the downloaded XML, so they are
            ' checked against the root below before anything is written.
            Dim strDocumentFilename As String = System.IO.Path.Combine(strPPSDocumentPath, strFilePath, strName)
            Dim strPhysicalFilePath As String = System.IO.Path.Combine(strPPSDocumentPath, strFilePath)

            ' Both the folder and the full file name must resolve inside the documents root; a
            ' name such as "..\x" would leave it and is rejected before any file is created.
            If Not IsInsideFolder(strPPSDocumentPath, strPhysicalFilePath) OrElse Not IsInsideFolder(strPPSDocumentPath, strDocumentFilename) Then
                Throw New InvalidOperationException("Document path is outside the documents folder.")
            End If

            'Check if the specified file path exists.

            If Not System.IO.Directory.Exists(strPhysicalFilePath) Then
                System.IO.Directory.CreateDirectory(strPhysicalFilePath)
            End If
            ' The target is made empty first because the download loop only appends; old content
            ' would otherwise remain ahead of the new bytes.
            If System.IO.File.Exists(strDocumentFilename) Then
                'reset the file to empty
                Using myFileStream As FileStream = System.IO.File.Open(strDocumentFilename, FileMode.Open)
                    ' Truncating keeps the existing file and its attributes instead of deleting
                    ' and recreating it.
                    myFileStream.SetLength(0)
                    myFileStream.Close()
                End Using
            Else
                ' Creating the file up front leaves a zero-byte file in place when the file size
                ' is 0 and the loop never runs.
                Using fs As FileStream = System.IO.File.Create(strDocumentFilename)
                    fs.SetLength(0)
                    fs.Close()
                    'New file auto created. 
                    'cater for entering zero-bytes files
                End Using
            End If

            ' Here the receiver is the local system and the sender is named in the route, the
            ' reverse of the upload routes.
            Dim getDocumentAPI = New PPSAPIBase(sPPSSync & String.Format("/systems/{0}/sender/{1}/documents/{2}/chunk", strReceiverID, strSendingID, strDocumentTransactionID), strReceiverID, strSyncCycleID, strSyncSecret, "GET")
            getDocumentAPI.SetEndpoint(sPPSSync)
            getDocumentAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            getDocumentAPI.SetRoute(String.Format("/systems/{0}/sender/{1}/documents/{2}/chunk", strReceiverID, strSendingID, strDocumentTransactionID))
            getDocumentAPI.SetContentType(strMimeType) 'set the mimetype to set for the document created.
            ' Switches SendRequest to return raw bytes; a Nothing reply marks a failed chunk.
            getDocumentAPI.ReturnTypeByte(True) 'Set to download the document chunks every time uptil the total file size has been downloaded

            ' Counts bytes requested so far, advancing by chunk_size per pass.
            Dim fileOffset As Integer = 0
            Dim allPartsDownloaded As Boolean = True

            Try
                ' Append mode writes each received chunk after the previous one in the file
                ' emptied above.
                Using myFileStream As New FileStream(strDocumentFilename, FileMode.Append)
                    ' For file_size 2500 and chunk_size 1000 the ranges are (0,1000), (1000,2000)
                    ' and (2000,2500), and the offset goes 0, 1000, 2000, 3000 before the loop
                    ' stops.
                    While fileOffset < intFileSize
                        Dim startByte As Integer = fileOffset
                        ' The end is capped at the file size so the last range does not go past
                        ' the file.
                        Dim endByte As Integer = Math.Min(intFileSize, fileOffset + intChunkSize)

                        getDocumentAPI.AddRangeHeaders(startByte, endByte)
                        Dim response As Byte() = getDocumentAPI.SendRequest()
                        ' A missing chunk fails the whole document: the partial file is deleted so
                        ' no truncated copy remains, and the result becomes "0".
                        If response Is Nothing Then
                            allPartsDownloaded = False
                            Try
                                ' The stream must be closed before File.Delete, since the open
                                ' handle would block the delete.
                                myFileStream.Close()
                                'Delete the file if it has been downloaded partially.
                                System.IO.File.Delete(strDocumentFilename)
                                Exit While
                            Catch exdf As Exception
                                If debugmode = "1" Then WriteToFile("Exception = :" & exdf.Message.ToString & ":", "getdocument")
                                Exit While
                            End Try
                        End If
                        ' Writes exactly the bytes returned, whatever their count.
                        myFileStream.Write(response, 0, response.Length)
                        ' The offset advances by chunk_size, not by the bytes received, so ranges
                        ' stay aligned to chunk_size.
                        fileOffset += intChunkSize
                    End While
                    myFileStream.Close()
                End Using
            Catch iox As Exception
                ' This log is written whatever the debug setting, and the result still comes from
                ' allPartsDownloaded, so a write error during the loop can still return "1".
                WriteToFile("Exception = :" & iox.Message.ToString & ":", "getdocument")
            End Try
            ' "1" means no range came back empty; "0" means one did and the partial file was
            ' removed.
            If allPartsDownloaded Then
                GetDocument = "1"
            Else
                GetDocument = "0"
            End If
        Catch ex As System.Exception
            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "getdocument")
            ' Errors before the download, such as a bad XML field, a path outside the root or a
            ' failed create, return an empty string.
            Return strReturnCode
        End Try
    End Function

    ''' <summary>
    ''' Decides containment by comparing fully resolved paths as text, ignoring case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal strBase As String, ByVal strCandidate As String) As Boolean
        ' Empty input resolves to the current directory; trailing separators are trimmed so
        ' "D:\Docs\" and "D:\Docs" compare equal.
        Dim strRoot As String = Path.GetFullPath(If(String.IsNullOrEmpty(strBase), ".", strBase)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim strFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(strCandidate), ".", strCandidate)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' The root itself counts as inside, which allows an empty relative folder.
        If String.Equals(strFull, strRoot, StringComparison.OrdinalIgnoreCase) Then Return True
        ' The appended separator stops prefix matches: with root "D:\Docs", "D:\Docs\a" is inside,
        ' "D:\DocsOld" is not, and "D:\Docs\..\x" resolves to "D:\x", which is not.
        Return strFull.StartsWith(strRoot & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Flattens a VFPData document into name/value pairs: every child of every table under the root
    ''' becomes one entry with trimmed text.
    ''' </summary>
    Private Shared Function XMLToDictionary(ByVal strXML As String) As Dictionary(Of String, String)

        Dim xmlDoc = New XmlDocument
        xmlDoc.LoadXml(strXML)
        ' Without a leading slash this selects the document element only when it is named VFPData;
        ' any other root gives no nodes and an empty dictionary.
        Dim vfpDataNodes = xmlDoc.SelectNodes("VFPData")
        Dim dctValues As New Dictionary(Of String, String)
        Dim strName, strValue As String

        For Each vfpnode As XmlNode In vfpDataNodes
            ' Each child of the root is treated as a table; its child elements are the fields.
            For Each nodetable As XmlNode In vfpnode
                For Each node As XmlNode In nodetable.ChildNodes
                    strName = node.Name
                    strValue = node.InnerText

                    ' Add throws on a repeated field name, so two tables with the same fields
                    ' raise an exception instead of overwriting.
                    dctValues.Add(strName, strValue.Trim)
                Next
            Next
        Next
        Return dctValues
    End Function

    ''' <summary>
    ''' Closes the sync cycle opened by StartSyncCycle, passing its id and secret, and returns "1"
    ''' when the server reports success.
    ''' </summary>
    Public Function EndSyncCycle(ByVal inSerialno As String, ByVal inSyncCycleID As String, ByVal inSyncSecret As String) As String

        EndSyncCycle = ""
        Dim strReturnCode As String = ""
        Dim sroute As String = "/systems/" & inSerialno & "/end-sync-cycle"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, inSerialno, inSyncCycleID, inSyncSecret, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim response = pAPI.SendRequest
            If TypeOf (response) Is Dictionary(Of String, Object) Then
                ' Success is read late-bound; a missing key throws and leaves the empty result.
                If response("success") Then
                    strReturnCode = "1"
                End If
            End If
            EndSyncCycle = strReturnCode
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "synccyclelog")
        End Try
    End Function

    ''' <summary>
    ''' Lists the systems to sync for a server name as a dictionary with one "syncsystems" entry
    ''' holding a list of strings; no records or an exception give an empty dictionary.
    ''' </summary>
    Public Function GetSyncMasterSystems(ByVal inServerName As String) As Dictionary(Of String, Object)

        GetSyncMasterSystems = New Dictionary(Of String, Object)
        Dim dctReturnValue As New Dictionary(Of String, Object)
        Dim sroute As String = "/systems/get-systems-for-sync"
        Try
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, "", "", Nothing, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim dctParams As New Dictionary(Of String, Object)
            dctParams.Add("servername", inServerName)

            pAPI.SetParams(dctParams, "QUERY")
            Dim response = pAPI.SendRequest
            ' Without a records list the returned dictionary has no "syncsystems" key, so callers
            ' must check for it.
            If TypeOf (response) Is Dictionary(Of String, Object) And response.containskey("records") Then
                Dim lst As New List(Of String)
                For Each kdct As Object In response("records")
                    For Each kvp As KeyValuePair(Of String, Object) In kdct
                        ' Every field value of every record is added, trimmed, to one flat list;
                        ' record boundaries and field names are not kept.
                        lst.Add(Trim(kvp.Value))
                    Next
                Next
                ' The list goes under a single fixed key; a records list with no entries still
                ' produces the key with an empty list.
                dctReturnValue.Add("syncsystems", lst)
            End If


            ' The fresh dictionary is returned even when nothing was added.
            GetSyncMasterSystems = dctReturnValue
        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "syncmastersystemslog")
        End Try
    End Function

    ''' <summary>
    ''' Reads a system's registration sync data and returns either its receiving systems or its
    ''' sending systems as VFPData XML, picked by inAction.
    ''' </summary>
    Public Function GetRegFamilyInfo(ByVal inSerialno As String, ByVal inAction As String) As String

        GetRegFamilyInfo = ""
        Dim rssystemstring As New StringBuilder
        Dim ssystemstring As New StringBuilder
        Dim strTValue As String = ""
        Dim sroute As String = "/admin/registration/" & inSerialno & "/sync"
        Try
            ' Uses an admin route with a fixed literal as the second constructor argument and no
            ' cycle id or secret.
            Dim pAPI As New PPSAPIBase(sPPSSync & sroute, "888889", "", Nothing, "GET")
            pAPI.SetEndpoint(sPPSSync)
            pAPI.SetTokens(My.Settings.consumer_token, My.Settings.consumer_secret, My.Settings.token, My.Settings.token_secret)
            pAPI.SetRoute(sroute)
            Dim response = pAPI.SendRequest
            ' Both lists are built from the record's "row" entry; if record or row is missing,
            ' both strings stay empty and the method returns an empty string.
            If TypeOf (response) Is Dictionary(Of String, Object) And response.containskey("record") Then
                Dim dctReg As Dictionary(Of String, Object) = response.item("record")
                If dctReg.ContainsKey("row") Then
                    Dim dctRow As Dictionary(Of String, Object) = dctReg.Item("row")
                    ' Both keys are read with Item, so a row lacking either list throws and ends
                    ' in the Catch.
                    Dim rsystem As ArrayList = dctRow.Item("receiving_systems")
                    Dim ssystem As ArrayList = dctRow.Item("sending_systems")
                    ' An empty receiving list produces the self-closing root rather than no
                    ' output.
                    If rsystem.Count > 0 Then


                        rssystemstring.AppendLine("<?xml version=""1.0""?><VFPData>")
                        For Each rsl In rsystem

                            rssystemstring.AppendLine("<table>")
                            For Each kvp As KeyValuePair(Of String, Object) In rsl

                                If IsNothing(kvp.Value) Then
                                    ' Null values become empty elements; unlike the other XML
                                    ' builders, the values here are not trimmed.
                                    rssystemstring.AppendFormat("<{0}>{1}</{0}>", kvp.Key, strTValue).AppendLine()
                                Else
                                    ' ToString is used directly, so numbers and booleans appear in
                                    ' their .NET text form.
                                    rssystemstring.AppendFormat("<{0}>{1}</{0}>", kvp.Key, kvp.Value.ToString).AppendLine()
                                End If
                            Next
                            rssystemstring.AppendLine("</table>")
                        Next

                        rssystemstring.AppendLine("</VFPData>")
                    Else
                        ' Gives an explicit empty VFPData document when there are no receiving
                        ' systems.
                        rssystemstring.AppendLine("<?xml version=""1.0""?><VFPData/>")
                    End If

                    If ssystem.Count > 0 Then


                        ssystemstring.AppendLine("<?xml version=""1.0""?><VFPData>")
                        For Each ssl In ssystem

                            ssystemstring.AppendLine("<table>")
                            For Each kvp As KeyValuePair(Of String, Object) In ssl

                                If IsNothing(kvp.Value) Then
                                    ssystemstring.AppendFormat("<{0}>{1}</{0}>", kvp.Key, strTValue).AppendLine()
                                Else
                                    ssystemstring.AppendFormat("<{0}>{1}</{0}>", kvp.Key, kvp.Value.ToString).AppendLine()
                                End If
                            Next
                            ssystemstring.AppendLine("</table>")
                        Next

                        ssystemstring.AppendLine("</VFPData>")
                    Else
                        ssystemstring.AppendLine("<?xml version=""1.0""?><VFPData/>")
                    End If


                End If
            End If

            ' The action is matched without regard to case: "upload" returns the receiving
            ' systems, and any other value, including an empty one, returns the sending systems.
            If UCase(inAction) = "UPLOAD" Then
                GetRegFamilyInfo = rssystemstring.ToString
            Else
                GetRegFamilyInfo = ssystemstring.ToString

            End If


        Catch ex As System.Exception

            If debugmode = "1" Then WriteToFile("Exception = :" & ex.Message.ToString & ":", "syncfamilylog")
        End Try
    End Function


    ''' <summary>
    ''' Reads one value from HKEY_LOCAL_MACHINE, preferring the 64-bit registry view, and returns an
    ''' empty string when neither view has the key or the value.
    ''' </summary>
    Public Function GetRegValue(ByVal inSubKey As String, ByVal inValueKey As String) As String

        ' Both views are opened so values written by 32-bit or by 64-bit installers can be found.
        Dim rkRegistry64BaseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        Dim rkRegistry32BaseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
        Dim skeySubKey_64 As RegistryKey, skeySubKey_32 As RegistryKey, rsValue As String = ""

        skeySubKey_64 = rkRegistry64BaseKey.OpenSubKey(inSubKey)
        skeySubKey_32 = rkRegistry32BaseKey.OpenSubKey(inSubKey)

        ' If the key exists in the 64-bit view, only that view is read; a value missing there
        ' gives "" even when the 32-bit key has it.
        If (Not IsNothing(skeySubKey_64)) Then
            rsValue = CStr(rkRegistry64BaseKey.OpenSubKey(inSubKey).GetValue(inValueKey, Nothing))
            If rsValue Is Nothing Then rsValue = ""
        ElseIf Not IsNothing(skeySubKey_32) Then
            ' The 32-bit view is read only when the key is absent from the 64-bit view.
            rsValue = CStr(rkRegistry32BaseKey.OpenSubKey(inSubKey).GetValue(inValueKey, Nothing))
            If rsValue Is Nothing Then rsValue = ""
        End If
        ' CStr turns non-string values such as a DWORD into text, so a numeric 1 compares equal to
        ' "1" in the callers.
        GetRegValue = rsValue

    End Function

    ''' <summary>
    ''' Appends one timestamped line to a per-day log file named after inLogFile, under the
    ''' sync_location folder from the registry.
    ''' </summary>
    Public Sub WriteToFile(ByVal inString As String, ByVal inLogFile As String)

        Dim dtmNow As Date = Now, strdtmNow As String, strGetSyncPath As String, strGetSyncLogFile As String
        ' The date becomes part of the file name, so each log name gets a new file per day.
        strdtmNow = dtmNow.ToString("ddMMyyyy")
        strGetSyncPath = GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary", "sync_location")
        ' sync_location is joined without a separator and is expected to end with a backslash; the
        ' "logs" folder must already exist under it.
        strGetSyncLogFile = strGetSyncPath & "logs\" & inLogFile & strdtmNow & ".txt"
        Dim FileWriter As System.IO.StreamWriter
        FileWriter = My.Computer.FileSystem.OpenTextFileWriter(strGetSyncLogFile, True)
        ' Each entry ends with a time stamp down to milliseconds, and the file is opened in append
        ' mode for every call.
        FileWriter.WriteLine(inString & " - " & dtmNow.ToString("dd MM yyyy HH:mm:ss.fff"))
        FileWriter.Close()

    End Sub

End Class
