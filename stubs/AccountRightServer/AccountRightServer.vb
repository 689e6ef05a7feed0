' Stand-in AccountRight server (the real one can't be had here): serves the company files of a
' JSON file over HTTP and keeps their records in memory, the way the AccountRight SDK stand-in
' reads and changes them. Nothing is written back to the file.
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' GET BaseAddress lists the company files. Everything else is under BaseAddress/&lt;file Id&gt;/
''' and needs "x-companyfile-credentials" = Base64("username:password") of one of the file's users.
''' </summary>
Public Class AccountRightServer
    ''' <summary>
    ''' Loads the company files of the JSON file into FileStore objects, then answers requests on
    ''' one background thread, one request at a time, so the stores need no locking. Handle picks
    ''' the store by the first path part and checks the credentials header. It splits the remaining
    ''' parts into a route and an optional record UID and passes them to that store. Answer then
    ''' writes the status, the Location header and the JSON body.
    ''' </summary>
    Private Const PathBase As String = "/accountright"
    Private Shared ReadOnly JsonSettings As New JsonSerializerSettings With {
        .DateParseHandling = DateParseHandling.None, .FloatParseHandling = FloatParseHandling.Decimal}

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _files As New List(Of FileStore)

    Private Sub New(port As Integer, jsonFile As String)
        BaseAddress = $"http://localhost:{port}{PathBase}"
        _listener.Prefixes.Add(BaseAddress & "/")
        Dim root = JsonConvert.DeserializeObject(Of JObject)(File.ReadAllText(jsonFile), JsonSettings)
        For Each companyFile As JObject In root("CompanyFiles")
            _files.Add(New FileStore(companyFile, BaseAddress))
        Next
    End Sub

    ''' <summary>http://localhost:&lt;port&gt;/accountright, with no trailing slash.</summary>
    Public ReadOnly Property BaseAddress As String

    ''' <summary>Loads the JSON file and answers requests on a background thread until Stop.</summary>
    Public Shared Function Start(port As Integer, jsonFile As String) As AccountRightServer
        Dim server As New AccountRightServer(port, jsonFile)
        server._listener.Start()
        Dim listening As New Thread(AddressOf server.Listen) With {.IsBackground = True}
        listening.Start()
        Return server
    End Function

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Listen()
        Do
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Return ' stopped
            End Try
            Answer(context)
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim reply As (Status As Integer, Body As JToken, Location As String)
        Try
            reply = Handle(context.Request)
        Catch ex As Exception
            reply = (500, Message(ex.Message), Nothing)
        End Try
        Try
            Dim response = context.Response
            response.StatusCode = reply.Status
            If reply.Location IsNot Nothing Then response.AddHeader("Location", reply.Location)
            If reply.Body IsNot Nothing Then
                Dim bytes = Encoding.UTF8.GetBytes(reply.Body.ToString(Formatting.None))
                response.ContentType = "application/json; charset=utf-8"
                response.ContentLength64 = bytes.Length
                response.OutputStream.Write(bytes, 0, bytes.Length)
            End If
            response.Close()
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is IOException
            ' The caller went away before the answer was written.
        End Try
    End Sub

    Private Function Handle(request As HttpListenerRequest) As (Status As Integer, Body As JToken, Location As String)
        Dim parts = request.Url.AbsolutePath.Substring(PathBase.Length).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then
            If request.HttpMethod <> "GET" Then Return (405, Message("Only GET lists the company files."), Nothing)
            Return (200, New JArray(_files.Select(Function(f) f.Summary)), Nothing)
        End If

        Dim fileId As Guid
        Dim store = If(Guid.TryParse(parts(0), fileId), _files.FirstOrDefault(Function(f) f.Id = fileId), Nothing)
        If store Is Nothing Then Return (404, Message($"There is no company file {parts(0)}."), Nothing)
        If Not store.Accepts(request.Headers("x-companyfile-credentials")) Then
            Return (401, Message("The company file's username or password is wrong."), Nothing)
        End If

        ' The last part is a record's UID when it reads as one; the parts between make the route.
        Dim uid As Guid
        Dim hasUid = parts.Length > 2 AndAlso Guid.TryParse(parts.Last(), uid)
        Dim route = String.Join("/", parts.Skip(1).Take(parts.Length - If(hasUid, 2, 1)))
        Dim body As String
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Return store.Handle(request.HttpMethod, route, If(hasUid, uid, New Guid?), request.QueryString, body)
    End Function

    Private Shared Function Message(text As String) As JObject
        Return New JObject(New JProperty("Message", text))
    End Function

    ''' <summary>
    ''' One company file: a list of records per route, or one record for a route whose starting
    ''' value in the JSON file is an object (its UID is the file's Id).
    ''' </summary>
    Private Class FileStore
        Public ReadOnly Id As Guid
        Public ReadOnly Summary As JObject
        Private ReadOnly _address As String
        Private ReadOnly _users As JArray
        Private ReadOnly _lists As New Dictionary(Of String, List(Of JObject))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _singles As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)
        Private _nextRowId As Integer = 1

        Public Sub New(companyFile As JObject, baseAddress As String)
            Id = Guid.Parse(companyFile.Value(Of String)("Id"))
            _address = baseAddress & "/" & Id.ToString()
            Summary = New JObject(New JProperty("Id", Id.ToString()), New JProperty("Name", companyFile("Name")),
                                  New JProperty("Country", companyFile("Country")),
                                  New JProperty("ProductVersion", companyFile("ProductVersion")), New JProperty("Uri", _address))
            _users = If(TryCast(companyFile("Users"), JArray), New JArray())
            Dim records = TryCast(companyFile("Records"), JObject)
            If records Is Nothing Then Return
            For Each routeRecords In records.Properties()
                If routeRecords.Value.Type = JTokenType.Object Then
                    Dim record = DirectCast(routeRecords.Value, JObject)
                    record("UID") = Id.ToString()
                    record("URI") = _address & "/" & routeRecords.Name
                    _singles(routeRecords.Name) = record
                Else
                    For Each record As JObject In routeRecords.Value
                        If UidOf(record) = Guid.Empty Then record("UID") = Guid.NewGuid().ToString()
                        record("URI") = RecordAddress(routeRecords.Name, record)
                        GiveRowIds(record)
                        List(routeRecords.Name).Add(record)
                    Next
                End If
            Next
        End Sub

        Public Function Accepts(credentials As String) As Boolean
            If String.IsNullOrEmpty(credentials) Then Return False
            Dim text As String
            Try
                text = Encoding.UTF8.GetString(Convert.FromBase64String(credentials))
            Catch ex As FormatException
                Return False
            End Try
            Dim colon = text.IndexOf(":"c)
            If colon < 0 Then Return False
            Dim username = text.Substring(0, colon)
            Dim password = text.Substring(colon + 1)
            Return _users.Any(Function(u) String.Equals(u.Value(Of String)("Username"), username, StringComparison.OrdinalIgnoreCase) AndAlso
                                          u.Value(Of String)("Password") = password)
        End Function

        Public Function Handle(method As String, route As String, uid As Guid?, query As NameValueCollection, body As String) As (Status As Integer, Body As JToken, Location As String)
            If _singles.ContainsKey(route) Then
                If method <> "GET" Then Return (405, Message("This record can only be read."), Nothing)
                If uid.HasValue AndAlso uid.Value <> Id Then Return NotFound(route, uid)
                Return (200, _singles(route), Nothing)
            End If

            Dim records = List(route)
            Dim index = If(uid.HasValue, records.FindIndex(Function(r) UidOf(r) = uid.Value), -1)
            Select Case method
                Case "GET"
                    If Not uid.HasValue Then Return (200, Page(route, query), Nothing)
                    Dim found = _lists.Where(Function(l) String.Equals(l.Key, route, StringComparison.OrdinalIgnoreCase) OrElse
                                                         l.Key.StartsWith(route & "/", StringComparison.OrdinalIgnoreCase)).
                                       SelectMany(Function(l) l.Value).FirstOrDefault(Function(r) UidOf(r) = uid.Value)
                    If found Is Nothing Then Return NotFound(route, uid)
                    Return (200, found, Nothing)

                Case "DELETE"
                    If index < 0 Then Return NotFound(route, uid)
                    records.RemoveAt(index)
                    Return (200, Nothing, Nothing)

                Case "POST", "PUT"
                    ' POST adds a record with a new UID; PUT replaces the record of its UID.
                    If method = "POST" AndAlso uid.HasValue Then Return (405, Message("POST goes to the route, not to a record."), Nothing)
                    If method = "PUT" AndAlso index < 0 Then Return NotFound(route, uid)
                    Dim record = JsonConvert.DeserializeObject(Of JObject)(body, JsonSettings)
                    Dim refused = CheckReferences(record)
                    If refused IsNot Nothing Then Return (400, refused, Nothing)
                    record("UID") = If(uid, Guid.NewGuid()).ToString()
                    record("URI") = RecordAddress(route, record)
                    GiveRowIds(record)
                    If index < 0 Then
                        records.Add(record)
                        Return (201, Nothing, record.Value(Of String)("URI"))
                    End If
                    records(index) = record
                    Return (200, Nothing, Nothing)
            End Select
            Return (405, Message($"{method} is not answered here."), Nothing)
        End Function

        ''' <summary>Honours $top and $skip; NextPageLink while more records remain.</summary>
        Private Function Page(route As String, query As NameValueCollection) As JObject
            Dim records = List(route)
            Dim skip, top As Integer
            If Not Integer.TryParse(query("$skip"), skip) Then skip = 0
            If Not Integer.TryParse(query("$top"), top) Then top = Math.Max(records.Count - skip, 0)
            Dim nextPage As JToken = JValue.CreateNull()
            If skip + top < records.Count Then nextPage = $"{_address}/{route}?$top={top}&$skip={skip + top}"
            Return New JObject(New JProperty("Items", New JArray(records.Skip(skip).Take(top))),
                               New JProperty("NextPageLink", nextPage), New JProperty("Count", records.Count))
        End Function

        ''' <summary>An error list for each nested object whose UID is no record's in this file, or Nothing.</summary>
        Private Function CheckReferences(record As JObject) As JObject
            Dim known As New HashSet(Of Guid)(_lists.Values.SelectMany(Function(l) l).Select(AddressOf UidOf))
            known.Add(Id)
            Dim errors As New JArray()
            For Each nested In record.Descendants().OfType(Of JObject)()
                If nested("UID") IsNot Nothing AndAlso Not known.Contains(UidOf(nested)) Then
                    errors.Add(New JObject(New JProperty("Name", "InvalidReference"),
                                           New JProperty("Message", $"No record in this company file has the UID {nested("UID")}."),
                                           New JProperty("AdditionalDetails", nested.Path)))
                End If
            Next
            If errors.Count = 0 Then Return Nothing
            Return New JObject(New JProperty("Errors", errors))
        End Function

        ''' <summary>Each object in an array property without a RowID (or with 0) gets the next one.</summary>
        Private Sub GiveRowIds(record As JObject)
            For Each lines In record.Properties().Select(Function(p) p.Value).OfType(Of JArray)()
                For Each line In lines.OfType(Of JObject)()
                    If If(line.Value(Of Integer?)("RowID"), 0) = 0 Then
                        line("RowID") = _nextRowId
                        _nextRowId += 1
                    End If
                Next
            Next
        End Sub

        Private Function List(route As String) As List(Of JObject)
            If Not _lists.ContainsKey(route) Then _lists(route) = New List(Of JObject)
            Return _lists(route)
        End Function

        Private Function RecordAddress(route As String, record As JObject) As String
            Return $"{_address}/{route}/{UidOf(record)}"
        End Function

        Private Function NotFound(route As String, uid As Guid?) As (Status As Integer, Body As JToken, Location As String)
            Return (404, Message($"There is no record {uid} at {route}."), Nothing)
        End Function

        Private Shared Function UidOf(record As JObject) As Guid
            Dim uid As Guid
            If Guid.TryParse(record.Value(Of String)("UID"), uid) Then Return uid
            Return Guid.Empty
        End Function
    End Class
End Class
