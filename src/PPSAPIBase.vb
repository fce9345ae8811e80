' Builds, signs and sends one HTTP request with an OAuth-style HMAC-SHA1 Authorization header,
' then returns the response as a JSON dictionary, a byte array or plain text. A caller constructs
' it with the base settings, configures it through the setters (most return Me so they can be
' chained), and then calls SendRequest. SendRequest calls GenerateHeader, which joins endpoint and
' route and passes them to Authenticate, which signs with HashThis; it then adds parameters or a
' body, sends, and decodes. SetEndpoint has to be called before SendRequest, because
' GenerateHeader replaces url with the endpoint.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Net
Imports System.Web.Script.Serialization
Public Class PPSAPIBase
    Dim sFunction As String
    Dim route As String = ""
    Dim queryParams As New Dictionary(Of String, Object)
    Dim formParams As New Dictionary(Of String, Object)
    Dim binaryParameter As Byte()
    Dim testing As Boolean = False
    Public fullUrl As String
    ''' <summary>
    ''' Nonces already issued by this instance; Authenticate regenerates until it gets one not in
    ''' this list, so one object never reuses a nonce.
    ''' </summary>
    Dim usedNonces As New ArrayList
    Dim authHeader As String
    Dim signatureBase As String  '   base bit of string for the oauth sugnature
    Dim authString As String   '  ful string to be hashed for the oauth bitj
    Dim method As String = "GET"
    Dim endpoint As String
    Dim token As String = ""      '  holds the token for the api, may be empty og may be an oauth token
    Dim tokensecret As String  '  holds the token secret for oauth
    Dim consumertoken As String = "" '  holds the token that allows the application to access the server  .... ie not the user token
    Dim consumersecret As String   '  holds the secret that linls with the consumer token
    Dim paramString As String      '   string for holding parameters
    Dim jsonDecode As Boolean = True   '  indicates whther the content should be json encoded or not
    Dim byteDecode As Boolean = False
    Dim url As String     '  holds the base of the url being used
    Dim serialno As String
    Dim synccycleid As String = ""
    Dim syncsecret As String = ""
    Dim contentType As String    ' holds the contnent type to be used
    Dim sync As New SyncProcessFunctionLibrary
    ''' <summary>
    ''' Read once when the object is created; only the exact string "1" turns on the debug log lines
    ''' written by the constructor and SendRequest.
    ''' </summary>
    ReadOnly DebugMode As String = sync.GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary", "use_debug")
    Dim useRangeHeader As Boolean = False
    Dim rangeFrom As Integer = 0
    ''' <summary>
    ''' Nothing means an open-ended range starting at rangeFrom.
    ''' </summary>
    Dim rangeTo As Integer?

    ''' <summary>
    ''' The method is upper-cased so the later comparisons against "PUT" and "POST" and the
    ''' signature base match. The sync secret is masked in the debug log.
    ''' </summary>
    Public Sub New(inurl As String, inserialno As String, insynccycleid As String, Optional ByVal insyncsecret As String = Nothing, Optional ByVal inMethod As String = "GET")
        url = inurl
        serialno = inserialno
        synccycleid = insynccycleid
        syncsecret = insyncsecret
        method = inMethod.ToUpper
        If DebugMode = "1" Then
            WriteToFile("url-:" & url & ": serialno-:" & serialno & ": synccycleid-:" & synccycleid & ": syncsecret-:***: method-:" & method & ":", "testauthlog")
        End If
    End Sub


    ''' <summary>
    ''' Only records the range; SendRequest applies it to the HttpWebRequest.
    ''' </summary>
    Public Sub AddRangeHeaders(intFrom As Integer, Optional intTo As Integer? = Nothing)
        useRangeHeader = True
        rangeFrom = intFrom
        rangeTo = intTo
    End Sub

    ''' <summary>
    ''' Becomes the start of url when GenerateHeader runs, overwriting the url passed to the
    ''' constructor.
    ''' </summary>
    Function SetEndpoint(inendpoint As String)
        endpoint = inendpoint
        Return Me
    End Function

    Function SetMethod(inmethod As String)   '  indiocates the method to be used for the request
        method = inmethod.ToUpper
        Return Me
    End Function

    Function SetRoute(inroute As String)    ' indicates the route to be appended tot the endpint url
        route = inroute
        Return Me
    End Function

    ''' <summary>
    ''' The kind is compared case-insensitively and only "QUERY" or "FORM" are accepted; any other
    ''' value is ignored. The dictionary reference is stored as given, replacing the previous one.
    ''' </summary>
    Sub SetParams(inparams As Dictionary(Of String, Object), inmethod As String)    '  sets the paramters for the url
        Select Case inmethod.ToUpper
            Case "QUERY"
                queryParams = inparams
            Case "FORM"
                formParams = inparams
        End Select

    End Sub

    Sub SetBinaryParameter(aryBytes() As Byte)
        binaryParameter = aryBytes
    End Sub

    Function GetAuthHeader()   '   returns the oauth header
        Return authHeader
    End Function

    Function GetSignatureBase()
        Return signatureBase
    End Function

    Function GetAuthString()
        Return authString
    End Function

    ''' <summary>
    ''' JSON and byte decoding are mutually exclusive: turning JSON on clears the byte flag, and
    ''' ReturnTypeByte does the reverse. With both off, SendRequest returns text.
    ''' </summary>
    Function Json(inJson As Boolean)  '  sets the json encode variable

        If inJson Then
            byteDecode = False
        End If
        jsonDecode = inJson
        Return Me
    End Function

    Sub ReturnTypeByte(blnReturnResponseInBytes As Boolean)
        If blnReturnResponseInBytes Then
            jsonDecode = False
        End If
        byteDecode = blnReturnResponseInBytes
    End Sub

    Function SetContentType(ByVal inContentType)
        contentType = inContentType
        Return Me
    End Function

    ''' <summary>
    ''' Argument order is consumer token, consumer secret, user token, user token secret. The
    ''' secrets only go into the signing key, never into the header.
    ''' </summary>
    Function SetTokens(inconsumertoken As String, inconsumersecret As String, intoken As String, intokensecret As String)
        '  sets token paramters
        token = intoken
        tokensecret = intokensecret
        consumertoken = inconsumertoken
        consumersecret = inconsumersecret
        Return Me
    End Function

    Private Function Authenticate(inurl As String) As Object
        '    authorise the connection

        Dim basedate As Date = "1970-01-01"
        ' OAuth timestamp as whole seconds since the Unix epoch in UTC.
        Dim time As Integer = DateDiff(DateInterval.Second, basedate, Date.UtcNow)

        ' generate a nonce

        Dim nonce As String = ""
        Dim Characters As String
        Dim rand As Random
        Dim generator As StringBuilder
        Dim intLoop As Integer
        Dim pos As Integer
        ' Each pass seeds a new Random from a fresh GUID hash and takes 30 characters from the
        ' alphanumeric list. It loops only when the result is already in usedNonces.
        Do
            Characters = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
            rand = New Random(Guid.NewGuid().GetHashCode())
            generator = New StringBuilder()

            For intLoop = 1 To 30
                pos = rand.Next(0, 61)
                generator.Append(Characters.Substring(pos, 1))
            Next
            nonce = generator.ToString()
        Loop While usedNonces.Contains(nonce)
        usedNonces.Add(nonce)


        ' The insertion order of this dictionary fixes the order of the parameters in both the
        ' signature base and the header.
        Dim oauthparams As New Dictionary(Of String, Object) From {
            {"oauth_nonce", nonce},
            {"oauth_timestamp", time},
            {"oauth_consumer_key", consumertoken},
            {"oauth_token", token},
            {"oauth_signature_method", "HMAC-SHA1"}
        }

        '  encode the params

        paramString = ""          ' initialise

        For Each item As KeyValuePair(Of String, Object) In oauthparams
            paramString &= item.Key & "=" & item.Value.ToString & "&"
        Next

        ' now add the query params if there are some

        If queryParams.Count > 0 Then
            ' Query parameters follow the oauth ones in the signed string, in dictionary order, so
            ' the server sees the same values that are appended to the URL.
            For Each kvitem As KeyValuePair(Of String, Object) In queryParams
                paramString += kvitem.Key & "=" + kvitem.Value + "&"
            Next
        End If

        ' There is always at least one trailing "&" to remove, because the five oauth parameters
        ' are always written.
        paramString = paramString.Substring(0, paramString.Length - 1)    '  remove the last &

        signatureBase = method & "&" & inurl & "&" & paramString

        '  add the consumer secret to the string
        Dim signatureKey As String
        authString = signatureBase

        ' The key is consumer secret and token secret joined by "&", with "&" plus the sync secret
        ' added when one was given. So "cs" and "ts" give "cs&ts", and adding "ss" gives
        ' "cs&ts&ss".
        If syncsecret IsNot Nothing Then
            signatureKey = consumersecret & "&" & tokensecret & "&" & syncsecret
        Else
            signatureKey = consumersecret & "&" & tokensecret
        End If

        '  hash this
        '  HMAC-SHA1
        ' add the required items etc
        oauthparams.Add("oauth_signature", HashThis(signatureBase, signatureKey))

        ' create the header
        authHeader = ""    ' initialise
        For Each item As KeyValuePair(Of String, Object) In oauthparams
            ' Every key in the dictionary starts with "oauth", including the signature that was
            ' just added, so all six are written as key="url-encoded value".
            If item.Key.Substring(0, 5) = "oauth" Then
                authHeader += item.Key & "=" & Chr(34) + System.Web.HttpUtility.UrlEncode(item.Value) + Chr(34) & ","
            End If
        Next
        ' Drops the trailing comma before the "OAuth " scheme prefix is added.
        authHeader = authHeader.Substring(0, authHeader.Length - 1)
        authHeader = "OAuth " & authHeader
        Return authHeader
    End Function


    ''' <summary>
    ''' Key and base string are converted as ASCII, and the HMAC-SHA1 digest is returned
    ''' Base64-encoded; that Base64 value is the oauth_signature.
    ''' </summary>
    Function HashThis(inSignatureBaseStr As String, inSignatureKey As String) As String


        Dim encoding As New ASCIIEncoding() 'Unicode is an alternate option
        Dim SignatureKey As Byte() = encoding.GetBytes(inSignatureKey)
        Dim SignatureBaseStr As Byte() = encoding.GetBytes(inSignatureBaseStr)

        Dim myhmac As New HMACSHA1(SignatureKey)
        Dim hashvalue As Byte() = myhmac.ComputeHash(SignatureBaseStr)
        Return System.Convert.ToBase64String(hashvalue)

    End Function


    Function GenerateHeader() As Object
        url = endpoint
        Dim sRoute As String = route
        ' sets the url and then passes this off to ge tthe authentication done
        If Not sRoute = "" Then
            If Not sRoute.Substring(0, 1) = "/" Then
                sRoute = "/" & sRoute
            End If
        End If

        url &= sRoute

        ' fullUrl holds the signed URL without the query string; SendRequest reads it back.
        fullUrl = url

        '    authorised
        Return Authenticate(url)
    End Function

    ''' <summary>
    ''' Query parameters take precedence: form parameters are encoded only when there are no query
    ''' parameters. Values are URL-encoded and keys are not, giving for example "a=1&amp;b=x+y".
    ''' </summary>
    Private Function DataToQueryString() As String

        '  converts the parameters into a query string

        Dim clsArr As New ArrayList


        If queryParams.Count > 0 Then
            For Each itm As KeyValuePair(Of String, Object) In queryParams
                clsArr.Add(itm.Key & "=" + HttpUtility.UrlEncode(itm.Value))
            Next
        ElseIf formParams.Count > 0 Then
            For Each itm As KeyValuePair(Of String, Object) In formParams
                clsArr.Add(itm.Key & "=" + HttpUtility.UrlEncode(itm.Value))
            Next
        End If

        Dim returnParams As String() = clsArr.ToArray(GetType(String))
        Return String.Join("&", returnParams)

    End Function

    ''' <summary>
    ''' Returns Nothing when the request throws. Otherwise it returns a Dictionary(Of String,
    ''' Object), a Byte array, or a String, depending on the Json and ReturnTypeByte flags.
    ''' </summary>
    Function SendRequest()

        Dim outData
        Dim parameters As ArrayList = New ArrayList()   '  array to hold the parameter variables
        Dim fileLength As Object = Nothing
        Dim strmType As Object = Nothing
        Dim byteData As Byte() = Nothing

        '  authenticate and get the header
        authHeader = GenerateHeader()
        ' Resets url to the signed base URL so the query string is appended to it exactly once.
        url = fullUrl

        If DebugMode = "1" Then WriteToFile("authheader = :" & authHeader & ": url = :" & url & ":", "synctestlog")

        '  add any parameters
        Dim queryData As String = DataToQueryString()

        ' Only one payload source is used: query parameters first, then form parameters, then the
        ' binary parameter.
        If queryParams.Count > 0 Then
            url &= "?" & queryData
        ElseIf formParams.Count > 0 Then
            ' With a JSON content type the form dictionary is serialised and sent as UTF-8.
            ' Otherwise the url-encoded string is sent in the system default encoding, with the
            ' content type defaulting to form-urlencoded.
            If contentType = "application/json" Then
                Dim serializer As JavaScriptSerializer = New JavaScriptSerializer
                Dim inputjson As String = serializer.Serialize(formParams)
                byteData = System.Text.Encoding.UTF8.GetBytes(inputjson)
                fileLength = byteData.Length
            Else
                byteData = System.Text.Encoding.Default.GetBytes(queryData)
                fileLength = byteData.Length
            End If
            If contentType IsNot Nothing Then
                strmType = contentType
            Else
                strmType = "application/x-www-form-urlencoded"
            End If

        ElseIf binaryParameter IsNot Nothing Then
            ' Raw bytes get a content type only if one was set explicitly.
            byteData = binaryParameter
            fileLength = byteData.Length
            If contentType IsNot Nothing Then
                strmType = contentType
            End If
        End If

        parameters.Add("Authorization: " & authHeader)
        parameters.Add("PPS-SystemID: " & serialno)
        parameters.Add("PPS-SyncCycleID: " & synccycleid)

        '    now make the call

        Dim Request As System.Net.HttpWebRequest = HttpWebRequest.Create(url)

        ' With no upper bound, AddRange(from) asks for everything from that offset to the end.
        If useRangeHeader Then
            If rangeTo IsNot Nothing Then
                Request.AddRange(rangeFrom, rangeTo.Value)
            Else
                Request.AddRange(rangeFrom)
            End If
        End If

        Request.Method = method
        For i As Integer = 0 To parameters.Count - 1
            Request.Headers.Add(parameters(i))
        Next

        ' A PUT or POST with no body still sends an explicit zero Content-Length.
        If Not IsNothing(fileLength) Then
            Request.ContentLength = fileLength
        Else
            If method = "PUT" OrElse method = "POST" Then
                Request.ContentLength = 0
            End If
        End If

        If Not IsNothing(strmType) Then
            Request.ContentType = strmType
        End If

        ' The body has to be written after ContentLength and ContentType are set, because opening
        ' the request stream fixes the headers.
        If Not IsNothing(byteData) Then
            Dim strm As Stream = Request.GetRequestStream()
            strm.Write(byteData, 0, byteData.Length)
            strm.Close()
        End If

        '    check the response


        Dim webresponse As System.Net.WebResponse
        Dim responseReader As System.IO.Stream
        Dim textresponse As String

        Try

            ' HttpWebRequest throws for error status codes as well as network failures, so any
            ' non-success response is logged and ends with Nothing.
            webresponse = Request.GetResponse()

        Catch ex As Exception
            WriteToFile("Exception = :" & ex.Message.ToString & ":", "sendrequest - Error from web response")
            Return Nothing
        End Try

        ' decode the response

        If jsonDecode Then

            responseReader = webresponse.GetResponseStream()
            textresponse = (New StreamReader(responseReader)).ReadToEnd()
            ' MaxJsonLength is raised to its maximum so large responses deserialise instead of
            ' exceeding the serializer's default limit.
            outData = (New JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}).Deserialize(Of Dictionary(Of String, Object))(textresponse)
        ElseIf byteDecode Then
            ' A 204 response has no body, so Nothing is returned instead of an empty array.
            If CType(webresponse, HttpWebResponse).StatusCode = HttpStatusCode.NoContent Then
                outData = Nothing
            Else
                responseReader = webresponse.GetResponseStream()
                Dim ms As MemoryStream = New MemoryStream
                responseReader.CopyTo(ms)
                outData = ms.ToArray
            End If
        Else
            responseReader = webresponse.GetResponseStream()
            textresponse = (New StreamReader(responseReader)).ReadToEnd()
            outData = textresponse
        End If
        webresponse.Close()

        Return outData

    End Function

    ''' <summary>
    ''' Appends one timestamped line to a daily file named from inLogFile followed by the date as
    ''' ddMMyyyy.
    ''' </summary>
    Public Sub WriteToFile(ByVal inString As String, ByVal inLogFile As String)

        '   writes the string to the log

        Dim dtNow As Date = Now()
        Dim sdate As String = dtNow.ToString("ddMMyyyy")
        Dim sync_folder As String = sync.GetRegValue("SOFTWARE\Lanvorio\NewSyncMechanism\SyncProcessFunctionLibrary", "sync_location")
        ' The folder from the registry is joined directly to "logs\", so it needs a trailing
        ' backslash for the file to land in that subfolder.
        Dim logfile As String = sync_folder & "logs\" & inLogFile & sdate & ".txt"
        Dim logWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(logfile, True)
        Dim strDateTime As String = dtNow.ToString("dd MM yyyy HH:mm:ss.fff")
        logWriter.WriteLine(inString & " - " & strDateTime)
        logWriter.Close()

    End Sub

End Class
