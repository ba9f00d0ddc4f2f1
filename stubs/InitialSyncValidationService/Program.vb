' Stand-in for the InitialSyncValidation WCF service (basicHttpBinding, SOAP 1.1): answers
' HelloWorld with a greeting for its user, and ValidateLaptop from the central services stand-in's
' server folder (Register.txt for the key, Sessions.txt for the session).
'   InitialSyncValidationService.exe <server folder> <listen prefix, e.g. http://127.0.0.1:8731/InitialSyncValidation/>
Imports System.Net
Imports System.Text
Imports System.Xml.Serialization

Public Module Program

    Private Const Tempuri As String = "http://tempuri.org/"
    Private _serverFolder As String

    Public Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: InitialSyncValidationService.exe <server folder> <listen prefix>")
            Environment.Exit(2)
        End If
        _serverFolder = Path.GetFullPath(args(0))
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(1))
        listener.Start()
        Console.WriteLine("InitialSyncValidation listening on " & args(1))
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            ' Requests are served one at a time on this thread. Any exception gives status 500
            ' with an empty body, whereas a WCF service over basicHttpBinding answers a failure
            ' with a SOAP fault envelope.
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                context.Response.StatusCode = 500
                context.Response.Close()
            End Try
        End While
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As New XmlDocument
        request.Load(context.Request.InputStream)
        Dim ns As New XmlNamespaceManager(request.NameTable)
        ns.AddNamespace("t", Tempuri)
        Dim body As New StringBuilder
        Using writer As XmlWriter = XmlWriter.Create(body, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            writer.WriteStartElement("s", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
            writer.WriteStartElement("s", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
            ' The operation is chosen by the first HelloWorld or ValidateLaptop element found
            ' anywhere in the request, and the SOAPAction header is ignored. WCF dispatches on
            ' that header instead.
            Dim hello As XmlNode = request.SelectSingleNode("//t:HelloWorld", ns)
            If hello IsNot Nothing Then
                writer.WriteStartElement("HelloWorldResponse", Tempuri)
                writer.WriteElementString("HelloWorldResult", Tempuri, "Hello " & Field(hello, ns, "user") & ", the validation service is running.")
                writer.WriteEndElement()
            Else
                Dim validate As XmlNode = request.SelectSingleNode("//t:ValidateLaptop", ns)
                If validate Is Nothing Then Throw New InvalidOperationException("Unknown operation")
                ValidateLaptop(writer, Field(validate, ns, "validationKey"), Field(validate, ns, "sessionID"))
            End If
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Using
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body.ToString())
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Field(ByVal operation As XmlNode, ByVal ns As XmlNamespaceManager, ByVal name As String) As String
        Dim node As XmlNode = operation.SelectSingleNode("t:" & name, ns)
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    Private Function Records(ByVal fileName As String) As String()()
        Dim file As String = Path.Combine(_serverFolder, fileName)
        If Not IO.File.Exists(file) Then Return New String()() {}
        Return IO.File.ReadAllLines(file).Where(Function(l) l.Trim().Length > 0 AndAlso Not l.TrimStart().StartsWith("#")).
            Select(Function(l) l.Split(";"c).Select(Function(f) f.Trim()).ToArray()).ToArray()
    End Function

    ''' <summary>
    ''' The laptop registered under the key (a DataSet with table Laptop), whether the session is
    ''' active, and the error text when the key is unknown.
    ''' </summary>
    Private Sub ValidateLaptop(ByVal writer As XmlWriter, ByVal key As String, ByVal sessionId As String)
        Dim entry As String() = Records("Register.txt").FirstOrDefault(Function(r) r(0) = key)
        Dim sessionOK As Boolean = Records("Sessions.txt").Any(Function(r) r(0).Equals(If(sessionId, ""), StringComparison.OrdinalIgnoreCase) AndAlso r(1) = "A")
        writer.WriteStartElement("ValidateLaptopResponse", Tempuri)
        If entry Is Nothing Then
            WriteNil(writer, "ValidateLaptopResult")
        Else
            Dim laptop As New DataTable("Laptop")
            For Each column As String In {"LaptopID", "LocalAgency", "Clinic", "NDTServer"}
                laptop.Columns.Add(column)
            Next
            laptop.Rows.Add(entry(1), entry(2), entry(3), entry(5))
            Dim result As New DataSet("ValidateLaptop")
            result.Tables.Add(laptop)
            Call New XmlSerializer(GetType(DataSet), New XmlRootAttribute("ValidateLaptopResult") With {.Namespace = Tempuri}).Serialize(writer, result)
        End If
        writer.WriteElementString("sessionOK", Tempuri, XmlConvert.ToString(sessionOK))
        If entry Is Nothing Then
            writer.WriteElementString("errors", Tempuri, "Validation key " & key & " is not registered.")
        Else
            WriteNil(writer, "errors")
        End If
        writer.WriteEndElement()
    End Sub

    Private Sub WriteNil(ByVal writer As XmlWriter, ByVal name As String)
        writer.WriteStartElement(name, Tempuri)
        writer.WriteAttributeString("xsi", "nil", "http://www.w3.org/2001/XMLSchema-instance", "true")
        writer.WriteEndElement()
    End Sub

End Module
