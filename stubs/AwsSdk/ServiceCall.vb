' Stands in for the AWSSDK.Core request pipeline of the stand-in service packages: SigV4-signed HTTP calls and answer reading.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports Amazon.Runtime
Imports Amazon.Runtime.Internal.Auth

Namespace Amazon
    Friend Class ServiceCall
        Private Shared ReadOnly Http As New HttpClient
        Private ReadOnly Credentials As AWSCredentials
        Private ReadOnly SigningRegion, SigningName, BaseUrl As String

        ''' <summary>host may hold {0} for the region; a global service signs for us-east-1. AWS_ENDPOINT_URL replaces the address.</summary>
        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint, signingName As String, host As String, Optional isGlobal As Boolean = False)
            Me.Credentials = credentials
            SigningRegion = If(isGlobal, "us-east-1", region.SystemName)
            Me.SigningName = signingName
            Dim url = Environment.GetEnvironmentVariable("AWS_ENDPOINT_URL")
            BaseUrl = If(String.IsNullOrEmpty(url), "https://" & String.Format(host, region.SystemName), url).TrimEnd("/"c)
        End Sub

        ''' <summary>Query protocol (IAM, ELBv2, SES): the request's properties as form fields; the answer's Result element read into T.</summary>
        Public Async Function Query(Of T)(action As String, version As String, request As Object) As Task(Of T)
            Dim fields As New List(Of String) From {"Action=" & action, "Version=" & version}
            Flatten("", request, fields)
            Dim x = Await Send(HttpMethod.Post, "/", "", String.Join("&", fields), "application/x-www-form-urlencoded; charset=utf-8", Nothing)
            Return Done(Of T)(x.Elements.First(Function(e) e.Name.LocalName = action & "Result"))
        End Function

        ''' <summary>REST-XML GET (Route53, CloudFront); query holds encoded pairs sorted by name.</summary>
        Public Async Function RestGet(Of T)(path As String, query As IEnumerable(Of KeyValuePair(Of String, String))) As Task(Of T)
            Dim q = String.Join("&", query.Where(Function(p) p.Value IsNot Nothing).OrderBy(Function(p) p.Key, StringComparer.Ordinal).Select(Function(p) p.Key & "=" & Uri.EscapeDataString(p.Value)))
            Return Done(Of T)(Await Send(HttpMethod.Get, path, q, "", Nothing, Nothing))
        End Function

        ''' <summary>JSON 1.1 protocol (Route53Domains): the request as JSON to the target operation.</summary>
        Public Async Function Json(Of T)(target As String, request As Object) As Task(Of T)
            Dim body = JsonSerializer.Serialize(request, request.GetType, New JsonSerializerOptions With {.DefaultIgnoreCondition = Serialization.JsonIgnoreCondition.WhenWritingNull})
            Return Done(Of T)(Await Send(HttpMethod.Post, "/", "", body, "application/x-amz-json-1.1", target))
        End Function

        ''' <summary>
        ''' Each call is sent exactly once. The SDK by default retries throttling, server and
        ''' transient network failures, but here the first failure reaches the caller as an
        ''' exception or an HttpRequestException.
        ''' </summary>
        Private Async Function Send(method As HttpMethod, path As String, query As String, body As String, contentType As String, target As String) As Task(Of XElement)
            Dim uri As New Uri(BaseUrl & path & If(query = "", "", "?" & query))
            Dim now = DateTime.UtcNow
            Dim hash = Convert.ToHexStringLower(AWS4Signer.ComputeHash(body))
            Dim headers As New SortedDictionary(Of String, String)(StringComparer.Ordinal) From {
                {"host", uri.Authority}, {"x-amz-content-sha256", hash}, {"x-amz-date", now.ToString("yyyyMMdd\THHmmss\Z", CultureInfo.InvariantCulture)}}
            If target IsNot Nothing Then headers("x-amz-target") = target
            Dim ic = If(TypeOf Credentials Is AnonymousAWSCredentials, Nothing, Credentials.GetCredentials())
            If ic IsNot Nothing AndAlso ic.UseToken Then headers("x-amz-security-token") = ic.Token
            Dim req As New HttpRequestMessage(method, uri)
            For Each h In headers.Where(Function(p) p.Key <> "host")
                req.Headers.TryAddWithoutValidation(h.Key, h.Value)
            Next
            If ic IsNot Nothing Then
                Dim signed = String.Join(";", headers.Keys)
                Dim canonical = String.Join(vbLf, method.Method, uri.AbsolutePath, query, String.Concat(headers.Select(Function(h) h.Key & ":" & h.Value & vbLf)), signed, hash)
                req.Headers.TryAddWithoutValidation("Authorization", AWS4Signer.ComputeSignature(ic, SigningRegion, now, SigningName, signed, canonical).ForAuthorizationHeader)
            End If
            If method <> HttpMethod.Get Then req.Content = New StringContent(body, Text.Encoding.UTF8, Net.Http.Headers.MediaTypeHeaderValue.Parse(contentType))
            Using resp = Await Http.SendAsync(req)
                Dim text = Await resp.Content.ReadAsStringAsync()
                If Not resp.IsSuccessStatusCode Then Throw Failure(resp.StatusCode, text)
                Return If(text.TrimStart.StartsWith("{"), FromJson("Result", JsonDocument.Parse(text).RootElement), XElement.Parse(text))
            End Using
        End Function

        Private Shared Function Done(Of T)(x As XElement) As T
            Dim r = Map(GetType(T), x)
            ' Only HttpStatusCode is set on the response here. The SDK also fills
            ' ResponseMetadata, including the request id.
            If TypeOf r Is AmazonWebServiceResponse Then DirectCast(r, AmazonWebServiceResponse).HttpStatusCode = HttpStatusCode.OK
            Return DirectCast(r, T)
        End Function

        ''' <summary>AWS's error answer (XML or JSON) as the SDK's exception.</summary>
        Friend Shared Function Failure(status As HttpStatusCode, text As String) As AmazonServiceException
            Dim x As XElement = Nothing
            Try
                x = If(text.TrimStart.StartsWith("{"), FromJson("Error", JsonDocument.Parse(text).RootElement), XElement.Parse(text))
            Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is JsonException
            End Try
            Dim find = Function(name As String) x?.DescendantsAndSelf.FirstOrDefault(Function(e) e.Name.LocalName.Equals(name, StringComparison.OrdinalIgnoreCase) AndAlso Not e.HasElements)?.Value
            Dim code = If(find("Code"), find("__type"))?.Split("#"c).Last
            ' The stub always builds the base AmazonServiceException. The SDK throws
            ' service-specific subclasses, such as per-service exceptions and error-code types
            ' like IAM's NoSuchEntityException. Catch blocks written for those types never match
            ' against this stub, so callers must test ErrorCode or StatusCode instead.
            Return New AmazonServiceException(If(find("Message"), text), If(status < HttpStatusCode.InternalServerError, ErrorType.Sender, ErrorType.Receiver), code, find("RequestId"), status)
        End Function

        ''' <summary>Query-protocol form fields: nested names joined by dots, list items as member.N.</summary>
        Private Shared Sub Flatten(prefix As String, value As Object, fields As List(Of String))
            If value Is Nothing Then Return
            If TypeOf value Is String OrElse TypeOf value Is ConstantClass OrElse value.GetType.IsPrimitive Then
                fields.Add(Uri.EscapeDataString(prefix) & "=" & Uri.EscapeDataString(If(TypeOf value Is Boolean, value.ToString.ToLowerInvariant, Convert.ToString(value, CultureInfo.InvariantCulture))))
            ElseIf TypeOf value Is IO.MemoryStream Then
                Flatten(prefix, Convert.ToBase64String(DirectCast(value, IO.MemoryStream).ToArray), fields)
            ElseIf TypeOf value Is IList Then
                Dim items = DirectCast(value, IList)
                For i = 0 To items.Count - 1
                    Flatten($"{prefix}.member.{i + 1}", items(i), fields)
                Next
            Else
                For Each p In value.GetType.GetProperties
                    Flatten(If(prefix = "", "", prefix & ".") & p.Name, p.GetValue(value), fields)
                Next
            End If
        End Sub

        ''' <summary>Reads an answer element into the SDK type: properties from child elements of the same name, lists from all children.</summary>
        Friend Shared Function Map(type As Type, x As XElement) As Object
            If x Is Nothing Then Return Nothing
            Dim u = If(Nullable.GetUnderlyingType(type), type)
            If u Is GetType(String) Then Return x.Value
            If GetType(ConstantClass).IsAssignableFrom(u) Then Return Activator.CreateInstance(u, x.Value)
            Dim d As Double
            If u Is GetType(DateTime) Then Return If(Double.TryParse(x.Value, NumberStyles.Float, CultureInfo.InvariantCulture, d), DateTime.UnixEpoch.AddSeconds(d), DateTime.Parse(x.Value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal))
            If u.IsPrimitive Then Return Convert.ChangeType(x.Value, u, CultureInfo.InvariantCulture)
            Dim o = Activator.CreateInstance(u)
            If TypeOf o Is IList Then
                For Each c In x.Elements
                    DirectCast(o, IList).Add(Map(u.GetGenericArguments(0), c))
                Next
                Return o
            End If
            For Each p In u.GetProperties.Where(Function(q) q.CanWrite)
                Dim c = x.Elements.FirstOrDefault(Function(e) e.Name.LocalName = p.Name)
                If c IsNot Nothing Then p.SetValue(o, Map(p.PropertyType, c))
            Next
            Return o
        End Function

        ''' <summary>A JSON value as an element for Map: object members as children, array items as member children.</summary>
        Friend Shared Function FromJson(name As String, j As JsonElement) As XElement
            Select Case j.ValueKind
                Case JsonValueKind.Object : Return New XElement(name, j.EnumerateObject.Select(Function(p) FromJson(p.Name, p.Value)))
                Case JsonValueKind.Array : Return New XElement(name, j.EnumerateArray.Select(Function(e) FromJson("member", e)))
                Case JsonValueKind.Null : Return Nothing
                Case JsonValueKind.String : Return New XElement(name, j.GetString)
                Case Else : Return New XElement(name, j.GetRawText)
            End Select
        End Function
    End Class
End Namespace
