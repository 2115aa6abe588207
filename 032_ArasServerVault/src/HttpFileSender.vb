Imports System.Net
Imports System.Globalization
Imports Aras.Server.Vault.Interface
Imports System.Web
Imports System.IO

''' <summary>
''' Help class for composing http response.
''' </summary>
Friend Module HttpFileSender
    ''' <summary>
    ''' Separates the parts of a multipart/byteranges body; the same literal is repeated in
    ''' HeaderContentTypeMultipartValue, so changing one without the other leaves clients unable to
    ''' find the parts, and GetContentLength relies on its 32-character length.
    ''' </summary>
    Private Const BoundaryStringValue As String = "06640C40D91847DAA4BD0A7F5E2D395E"

    Private Const HeaderContentTypeMultipartValue As String = _
        "multipart/byteranges; boundary=06640C40D91847DAA4BD0A7F5E2D395E"
    Private Const HeaderContentTypeDefaultValue As String = "application/octet-stream"
    ''' <summary>
    ''' Placeholders are first byte, last byte (both zero-based and inclusive) and total file
    ''' length, e.g. bytes 0-499/1000; the unsatisfiable form reports only the total.
    ''' </summary>
    Private Const HeaderContentRangeSatisfailableFormat As String = "bytes {0}-{1}/{2}"
    Private Const HeaderContentRangeUnsatisfailableFormat As String = "bytes */{0}"

    ''' <summary>
    ''' Process response.
    ''' </summary>
    ''' <param name="context">Current context.</param>
    ''' <param name="vaultFile">File wrapper object.</param>
    ''' <param name="fileContentInfo">File Info object</param>
    ''' <param name="desiredFileName">Downloaded file name.</param>
    ''' <returns>Result code.</returns>
    Friend Function FillRequest(ByVal context As IHttpContext, ByVal vaultFile As IVaultFile, _
                                ByVal fileContentInfo As ContentTypeInfo, _
                                Optional ByVal desiredFileName As String = Nothing) As System.Net.HttpStatusCode
        Dim response As IHttpResponse = context.Response
        Dim request As IHttpRequest = context.Request

        ' Filled by ParseRequestRange: each entry is {first, last} inclusive byte offsets, and
        ' multipartHeaderList gets one array of part header lines per entry, at the same index,
        ' only when there are two or more ranges.
        Dim rangeList As List(Of Long()) = New List(Of Long())
        Dim multipartHeaderList As New List(Of String())
        ' Only GET writes a body; HEAD and other methods receive the same headers, including
        ' Content-Length, without content. The comparison is case-sensitive.
        Dim isGet As Boolean = request.HttpMethod.Equals("GET")

        Dim contentType As String = fileContentInfo.MimeType
        ' A null or empty desiredFileName falls back to the vault file's own name.
        Dim fileName As String = If(String.IsNullOrEmpty(desiredFileName), vaultFile.Name, desiredFileName)

        ' Clearing first keeps anything buffered earlier out of this response and its headers.
        response.Clear()
        response.ClearHeaders()
        If String.IsNullOrEmpty(contentType) Then
            contentType = HeaderContentTypeDefaultValue
        End If

        If Not vaultFile.Exists Then
            Throw New HttpException(404, "File not found")
        End If

        ' Files larger than Int32.MaxValue bytes are refused with 413 before the Range header is
        ' even read.
        If vaultFile.Length > Int32.MaxValue Then
            Throw New HttpException(413, "Request entity too large")
        End If

        ' Returns 200 when there is no Range header, 206 when at least one range survives
        ' clamping, and 416 when a header was sent but none did.
        Dim status As HttpStatusCode = ParseRequestRange(request, vaultFile.Length, _
                                                        contentType, rangeList, _
                                                        multipartHeaderList)

        ' An unsatisfiable range ends processing with an exception, so none of the headers below
        ' are added for it.
        If status = HttpStatusCode.RequestedRangeNotSatisfiable Then
            Throw New HttpException(416, "Incorrect Request range")
        End If

        response.StatusCode = CInt(status)
        response.AppendHeader("Content-Type", GetContentType(status, rangeList, contentType))
        ' UrlEncode turns spaces into +, which clients would keep literally, so they are rewritten
        ' as %20; e.g. my file.txt becomes my%20file.txt.
        response.AppendHeader("Content-Disposition", _
                              "filename=" + _
                              HttpUtility.UrlEncode(fileName, System.Text.Encoding.UTF8).Replace("+", "%20"))
        response.AppendHeader("Accept-Ranges", "bytes")

        ' Only a single-range 206 gets a top-level Content-Range; with several ranges each part
        ' carries its own, and for 200 the value is empty and the header is skipped.
        Dim contentRange As String = GetContentRange(status, rangeList, vaultFile.Length)
        If Not String.IsNullOrEmpty(contentRange) Then
            response.AppendHeader("Content-Range", contentRange)
        End If

        ' Must equal the bytes FillContentBody writes, multipart framing included, or clients will
        ' wait for or cut off data.
        response.AppendHeader("Content-Length", _
                              GetContentLength(status, rangeList, multipartHeaderList, vaultFile.Length).ToString(CultureInfo.InvariantCulture))

        If isGet Then
            Try
                FillContentBody(response, CInt(status), rangeList, multipartHeaderList, vaultFile)
            Catch ex As IOException
                ' Output still buffered is discarded before reporting 500; parts already flushed
                ' to the client cannot be taken back.
                response.Clear()
                Throw New HttpException(500, ex.Message)
            End Try
        End If
        Return status
    End Function

    ''' <summary>
    ''' Turns the Range header into clamped inclusive byte pairs, skipping specs it cannot use
    ''' rather than failing the whole header.
    ''' </summary>
    Private Function ParseRequestRange(ByVal request As IHttpRequest, ByVal fileLength As Long, _
                                       ByVal contentType As String, _
                                       ByRef rangeList As List(Of Long()), _
                                       ByRef multipartHeaderList As List(Of String())) As HttpStatusCode
        Const PartialContentLength As HttpStatusCode = HttpStatusCode.PartialContent
        Dim rangeStatus As HttpStatusCode = HttpStatusCode.OK

        Dim rangeHeaderValue As String = request.Headers("Range")

        ' Chromium based browsers (Chrome, Opera etc) use own logic or send HEAD request before GET request in order to determine size of the resource.
        ' For Opera, Chrome browsers send range header with values it tries to get during GET.
        ' This behavior matches nginx server. Internet Explorer don't send Range header in request.
        If String.IsNullOrEmpty(rangeHeaderValue) Then
            Return HttpStatusCode.OK
        End If

        ' Drops the bytes= unit and splits on commas, ignoring empty items; each spec is then
        ' split at the dash, and specs that do not give exactly two pieces, such as 5 or 1-2-3,
        ' are skipped.
        Dim rangeArray As String() = rangeHeaderValue.Replace("bytes=", "").Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        For Each r As String In rangeArray
            Dim b As String() = r.Split("-".ToCharArray())
            If b IsNot Nothing AndAlso b.Length = 2 Then
                Dim minBound As Long
                Dim maxBound As Long
                ' An empty or non-numeric side becomes -1, meaning that bound was not given.
                If Not Int64.TryParse(b(0), minBound) Then
                    minBound = -1
                End If

                If Not Int64.TryParse(b(1), maxBound) Then
                    maxBound = -1
                End If

                ' Suffix form -N asks for the last N bytes; with N of 0 or absent, minBound stays
                ' -1 and the spec is dropped.
                If minBound = -1 Then
                    If maxBound > 0 Then
                        ' For a 1000-byte file, -200 gives 800-999, while -999 or -5000 reaches
                        ' this clamp and yields the whole file 0-999.
                        If maxBound >= (fileLength - 1) Then
                            maxBound = fileLength - 1
                            minBound = 0
                        Else
                            minBound = fileLength - maxBound
                            maxBound = fileLength - 1
                        End If
                    End If
                Else
                    ' Explicit end is clamped to the last byte, e.g. 900-5000 on 1000 bytes gives
                    ' 900-999; a reversed pair like 500-100 is dropped.
                    If maxBound >= 0 Then
                        If maxBound >= (fileLength - 1) Then
                            maxBound = fileLength - 1
                        End If
                        If maxBound < minBound Then
                            maxBound = -1
                            minBound = -1
                        End If
                    Else
                        ' Open end N- runs to the last byte if N is inside the file, otherwise it
                        ' is dropped. For an empty file every spec is dropped, so any Range header
                        ' yields 416.
                        If minBound < fileLength Then
                            maxBound = fileLength - 1
                        Else
                            minBound = -1
                        End If
                    End If
                End If

                If (minBound >= 0) And (maxBound >= 0) Then
                    rangeList.Add(New Long() {minBound, maxBound})
                End If
            End If
        Next

        ' Ranges keep request order; overlapping or repeated ranges are neither merged nor
        ' removed, so each is sent as given.
        If rangeList.Count = 1 Then
            rangeStatus = PartialContentLength
        ElseIf rangeList.Count > 1 Then
            For Each rp As Long() In rangeList
                ' Each part header is the boundary line, the part's Content-Type and its own
                ' Content-Range.
                multipartHeaderList.Add(New String() {"--" + BoundaryStringValue, _
                                                      "Content-Type: " + contentType, _
                                                      "Content-Range: " + String.Format(CultureInfo.InvariantCulture, _
                                                                                        HeaderContentRangeSatisfailableFormat, _
                                                                                        rp(0), _
                                                                                        rp(1), _
                                                                                        fileLength)})
            Next
            rangeStatus = PartialContentLength
        Else
            ' Reached when a Range header was present but produced no usable pair.
            rangeStatus = HttpStatusCode.RequestedRangeNotSatisfiable
        End If
        Return rangeStatus
    End Function

    Private Sub FillContentBody(ByVal response As IHttpResponse, ByVal statusCode As Integer, _
                                ByVal rangeList As List(Of Long()), _
                                ByVal multipartHeaderList As List(Of String()), _
                                ByVal vaultFile As IVaultFile)
        ' statusCode arrives as an Integer and is compared to the enum values; any other status
        ' writes no body.
        If statusCode = HttpStatusCode.OK Then
            vaultFile.Transmit(response, 0, vaultFile.Length)
        ElseIf statusCode = HttpStatusCode.PartialContent Then
            If rangeList.Count = 1 Then
                Dim nextRange As Long() = rangeList(0)
                ' Bounds are inclusive, so the count is last - first + 1: 800-999 sends 200 bytes.
                vaultFile.Transmit(response, nextRange(0), nextRange(1) - nextRange(0) + 1)
                response.Flush()
            ElseIf rangeList.Count > 1 Then
                For range As Integer = 0 To rangeList.Count - 1
                    Dim range_ As Long() = rangeList(range)
                    Dim rangeHeader As String() = multipartHeaderList(range)
                    ' Each part is written as header lines, a blank line, the bytes and a line
                    ' break; GetContentLength counts every line ending as two characters and every
                    ' character as one byte, so this framing and that count must change together.
                    For idx As Integer = 0 To rangeHeader.Length - 1
                        response.Output.WriteLine(rangeHeader(idx))
                    Next
                    response.Output.WriteLine()
                    vaultFile.Transmit(response, range_(0), range_(1) - range_(0) + 1)
                    response.Output.WriteLine()
                    ' Flushing after each part pushes it to the client before the next range is
                    ' read.
                    response.Flush()
                Next
                ' The closing boundary ends with -- and is followed by one more empty line.
                response.Output.WriteLine("--" + BoundaryStringValue + "--")
                response.Output.WriteLine()
            End If
        End If
    End Sub

    Private Function GetContentType(ByVal statusCode As HttpStatusCode, _
                                    ByVal rangeList As List(Of Long()), _
                                    ByVal contentType As String) As String
        ' Only several ranges need the multipart type; a single range keeps the file's own content
        ' type.
        If statusCode = HttpStatusCode.PartialContent And rangeList.Count > 1 Then
            Return HeaderContentTypeMultipartValue
        Else
            Return contentType
        End If
    End Function

    Private Function GetContentRange(ByVal statusCode As HttpStatusCode, _
                                     ByVal rangeList As List(Of Long()), _
                                     ByVal fileLength As Long) As String
        ' One range 0-499 of a 1000-byte file gives bytes 0-499/1000.
        If statusCode = HttpStatusCode.PartialContent And rangeList.Count = 1 Then
            Dim rangePart As Long() = rangeList(0)
            Return String.Format(CultureInfo.InvariantCulture, HeaderContentRangeSatisfailableFormat, _
                                 rangePart(0), rangePart(1), fileLength)
        ElseIf statusCode = HttpStatusCode.RequestedRangeNotSatisfiable Then
            Return String.Format(CultureInfo.InvariantCulture, HeaderContentRangeUnsatisfailableFormat, _
                                 fileLength)
        End If
        Return Nothing
    End Function

    Private Function GetContentLength(ByVal statusCode As HttpStatusCode, _
                                      ByVal rangeList As List(Of Long()), _
                                      ByVal multipartHeaderList As List(Of String()), _
                                      ByVal fileLength As Long) As Long
        ' Computes what FillContentBody will write for the same status and lists; any other status
        ' gives 0.
        If statusCode = HttpStatusCode.OK Then
            Return fileLength
        ElseIf statusCode = HttpStatusCode.PartialContent Then
            If rangeList.Count = 1 Then
                Dim rangePart As Long() = rangeList(0)
                Return (rangePart(1) - rangePart(0)) + 1
            ElseIf rangeList.Count > 1 Then
                Dim length As Long = 0
                For i As Integer = 0 To rangeList.Count - 1
                    Dim range As Long() = rangeList(i)
                    Dim rangeHeader As String() = multipartHeaderList(i)
                    ' Per part: the range bytes, each header line plus two for its line ending,
                    ' and 4 for the blank line after the headers and the line break after the
                    ' data.
                    length += (range(1) - range(0)) + 1
                    For x As Integer = 0 To rangeHeader.Count - 1
                        length += rangeHeader(x).Length + 2
                    Next
                    length += 4
                Next
                ' Closing framing: --, 32 boundary characters and -- plus a line ending make 38,
                ' and the final empty line adds 2, which is the boundary length plus 8.
                Return length + BoundaryStringValue.Length + 8
            End If
        End If
        Return 0
    End Function

End Module
