''' <summary>
''' Stand-in for the remote export web service: answers the SOAP call get_ObrenorData on
''' http://127.0.0.1:8642/obreNor_Export_WebService1/Service1.asmx with the customers of the asked
''' dealer and showroom, read afresh on each call from the customers file (first argument, else
''' customers.xml beside this program).
''' </summary>
Module Program
    Const Ns As String = "http://tempuri.org/WebService2/Service1"
    Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Sub Main(ByVal args() As String)
        Dim dataFile As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "customers.xml"))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:8642/obreNor_Export_WebService1/Service1.asmx/")
        listener.Start()
        Console.WriteLine("Export web service stand-in listening on 127.0.0.1:8642, customers from " & dataFile)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Dim reply As String = Answer(context.Request, dataFile)
                Send(context.Response, 200, reply)
            Catch ex As Exception
                Send(context.Response, 500, Envelope(Sub(w)
                                                         w.WriteStartElement("soap", "Fault", SoapNs)
                                                         w.WriteElementString("faultcode", "soap:Client")
                                                         w.WriteElementString("faultstring", ex.Message)
                                                         w.WriteEndElement()
                                                     End Sub))
            End Try
        Loop
    End Sub

    ''' <summary>Reads the wrapped get_ObrenorData request and returns the matching customers.</summary>
    Function Answer(ByVal request As HttpListenerRequest, ByVal dataFile As String) As String
        If request.Headers("SOAPAction") <> """" & Ns & "/get_ObrenorData""" Then
            Throw New InvalidOperationException("Unknown SOAPAction " & request.Headers("SOAPAction"))
        End If
        Dim doc As New XmlDocument
        doc.Load(request.InputStream)
        Dim names As New XmlNamespaceManager(doc.NameTable)
        names.AddNamespace("s", SoapNs)
        names.AddNamespace("e", Ns)
        Dim call_ As XmlNode = doc.SelectSingleNode("/s:Envelope/s:Body/e:get_ObrenorData", names)
        Dim dealer As Integer = CInt(call_.SelectSingleNode("e:Dealer_id", names).InnerText)
        Dim showroom As Integer = CInt(call_.SelectSingleNode("e:Showroom_id", names).InnerText)

        Dim customers As New DataSet
        customers.ReadXml(dataFile)
        Dim result As DataSet = customers.Clone()
        For Each row As DataRow In customers.Tables(0).Rows
            If CInt(row("Dealer_id")) = dealer AndAlso CInt(row("Showroom_id")) = showroom Then
                result.Tables(0).ImportRow(row)
            End If
        Next

        Return Envelope(Sub(w)
                            w.WriteStartElement("get_ObrenorDataResponse", Ns)
                            w.WriteStartElement("get_ObrenorDataResult")
                            result.WriteXmlSchema(w)
                            result.WriteXml(w, XmlWriteMode.DiffGram)
                            w.WriteEndElement()
                            w.WriteEndElement()
                        End Sub)
    End Function

    Function Envelope(ByVal writeBody As Action(Of XmlWriter)) As String
        Dim text As New StringWriter
        Using w As XmlWriter = XmlWriter.Create(text, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            w.WriteStartElement("soap", "Envelope", SoapNs)
            w.WriteStartElement("Body", SoapNs)
            writeBody(w)
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
        Return text.ToString()
    End Function

    Sub Send(ByVal response As HttpListenerResponse, ByVal status As Integer, ByVal body As String)
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(body)
        response.StatusCode = status
        response.ContentType = "text/xml; charset=utf-8"
        response.OutputStream.Write(bytes, 0, bytes.Length)
        response.Close()
    End Sub
End Module
