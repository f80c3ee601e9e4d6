' Stand-in for the real ws_esfa_mobile3_8 SOAP web service, for local runs and tests only.
' Serves the one operation the sender calls, get_inbox_path (SOAP 1.1, document/literal
' wrapped, namespace http://tempuri.org/), and answers any other operation with a SOAP Fault.
' Usage: ws_esfa_mobile.exe <prefix> <inbox-dir>
'   e.g. ws_esfa_mobile.exe http://localhost:8738/ws_esfa_mobile3_8.asmx/ /tmp/inbox
Module Service

   Private Const Ns As String = "http://tempuri.org/"
   Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
   Private ReadOnly InboxFolders() As String = {"pending", "processing", "errors", "processed", "temp"}

   Private InboxPath As String

   Function Main(ByVal args() As String) As Integer
      If args.Length <> 2 Then
         Console.Error.WriteLine("usage: ws_esfa_mobile.exe <prefix> <inbox-dir>")
         Return 2
      End If
      ' The caller joins folder names straight onto the path, so it must end with a separator.
      InboxPath = Path.GetFullPath(args(1)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
      For Each folder As String In InboxFolders
         Directory.CreateDirectory(InboxPath & folder)
      Next
      Dim listener As New HttpListener
      listener.Prefixes.Add(args(0))
      listener.Start()
      Console.WriteLine("Listening on " & args(0) & ", inbox " & InboxPath)
      Do
         Dim context As HttpListenerContext = listener.GetContext()
         Try
            Answer(context)
         Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
         Finally
            context.Response.Close()
         End Try
      Loop
   End Function

   Private Sub Answer(ByVal context As HttpListenerContext)
      Dim action As String = If(context.Request.Headers("SOAPAction"), "").Trim(""""c)
      Dim operation As String = ""
      If context.Request.HttpMethod = "POST" Then
         ' Wrapped style: the first element of soap:Body names the operation.
         Dim doc As New XmlDocument
         Try
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
               doc.LoadXml(reader.ReadToEnd())
            End Using
            Dim nsm As New XmlNamespaceManager(doc.NameTable)
            nsm.AddNamespace("soap", SoapNs)
            Dim request As XmlNode = doc.SelectSingleNode("/soap:Envelope/soap:Body/*", nsm)
            If request IsNot Nothing AndAlso request.NamespaceURI = Ns Then operation = request.LocalName
         Catch ex As XmlException
            WriteEnvelope(context.Response, 500, "soap:Client", "Request is not a SOAP 1.1 envelope: " & ex.Message, Nothing)
            Return
         End Try
      End If
      If operation = "get_inbox_path" AndAlso action = Ns & operation Then
         WriteEnvelope(context.Response, 200, Nothing, Nothing, InboxPath)
      Else
         WriteEnvelope(context.Response, 500, "soap:Client", "Operation not supported by this stand-in: " & If(action = "", operation, action), Nothing)
      End If
   End Sub

   ' Writes a get_inbox_pathResponse when faultCode is Nothing, otherwise a soap:Fault.
   Private Sub WriteEnvelope(ByVal response As HttpListenerResponse, ByVal status As Integer, ByVal faultCode As String, ByVal faultString As String, ByVal result As String)
      Dim body As New MemoryStream
      Using w As XmlWriter = XmlWriter.Create(body, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
         w.WriteStartElement("soap", "Envelope", SoapNs)
         w.WriteStartElement("Body", SoapNs)
         If faultCode Is Nothing Then
            w.WriteStartElement("get_inbox_pathResponse", Ns)
            w.WriteElementString("get_inbox_pathResult", Ns, result)
            w.WriteEndElement()
         Else
            w.WriteStartElement("Fault", SoapNs)
            w.WriteElementString("faultcode", "", faultCode)
            w.WriteElementString("faultstring", "", faultString)
            w.WriteEndElement()
         End If
         w.WriteEndElement()
         w.WriteEndElement()
      End Using
      response.StatusCode = status
      response.ContentType = "text/xml; charset=utf-8"
      response.ContentLength64 = body.Length
      response.OutputStream.Write(body.ToArray(), 0, CInt(body.Length))
   End Sub

End Module
