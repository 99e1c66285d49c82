' Stand-in for the activation web service that the License Manager (001_ControlActivation) calls
' through its SOAP client LiveCA.ControlActivation. It listens on this machine, on the port given
' on its command line, and answers the SOAP 1.1 document/literal calls that the License Manager
' makes: GetRegDefinition, GetComboData, CheckUserName, RegActivate and RegisterExisting.
' Arguments and replies are encrypted with the License Manager's own clsProductActivation.
' The form's definition and list data are the data files beside it; registrations are stored in
' Registrations.xml beside it. It grants no licence: activation goes through the licence library.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports ControlActivation

Module Program

    Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const ServiceNamespace As String = "http://tempuri.org/"

    ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ReadOnly RegistrationsFile As String = Path.Combine(Folder, "Registrations.xml")
    ReadOnly Crypt As New clsProductActivation

    ''' <summary>LiveCA.exe port: answers each call in turn until the process is ended.</summary>
    Sub Main(ByVal args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://localhost:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Activation web service stand-in on http://localhost:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The method is the SOAPAction's name after the service namespace; its arguments are the
    ''' children of the body's element of that name. A failure answers a SOAP fault.
    ''' </summary>
    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim method As String = If(context.Request.Headers("SOAPAction"), "").Trim(""""c).Replace(ServiceNamespace, "")
        Dim result As String = Nothing, fault As String = Nothing
        Try
            Dim request As New XmlDocument
            request.Load(context.Request.InputStream)
            Dim names As New XmlNamespaceManager(request.NameTable)
            names.AddNamespace("soap", SoapNamespace)
            names.AddNamespace("s", ServiceNamespace)
            Dim wrapper As XmlNode = request.SelectSingleNode("/soap:Envelope/soap:Body/s:" & XmlConvert.EncodeLocalName(method), names)
            If wrapper Is Nothing Then Throw New ArgumentException("No such method: " & method)
            Dim arg = Function(name As String) If(wrapper.SelectSingleNode("s:" & name, names)?.InnerText, "")
            Select Case method
                Case "GetRegDefinition"
                    result = GetRegDefinition(arg("LicenseCode"), arg("Language"))
                Case "GetComboData"
                    result = GetComboData(arg("XMLFilename"))
                Case "CheckUserName"
                    result = CheckUserName(arg("Username"))
                Case "RegActivate"
                    result = RegActivate(arg("RegData"), arg("ActData"))
                Case "RegisterExisting"
                    result = RegisterExisting(arg("Username"), arg("Password"), arg("LicenseCode"))
                Case Else
                    Throw New ArgumentException("No such method: " & method)
            End Select
        Catch ex As Exception
            fault = ex.Message
        End Try
        Console.WriteLine(method & If(fault Is Nothing, "", ": " & fault))

        Dim reply As New MemoryStream
        Using writer As XmlWriter = XmlWriter.Create(reply, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            writer.WriteStartElement("soap", "Envelope", SoapNamespace)
            writer.WriteStartElement("Body", SoapNamespace)
            If fault Is Nothing Then
                writer.WriteStartElement(method & "Response", ServiceNamespace)
                writer.WriteElementString(method & "Result", ServiceNamespace, result)
                writer.WriteEndElement()
            Else
                writer.WriteStartElement("Fault", SoapNamespace)
                writer.WriteElementString("faultcode", "", "soap:Server")
                writer.WriteElementString("faultstring", "", fault)
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Using
        context.Response.StatusCode = If(fault Is Nothing, 200, 500)
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = reply.Length
        context.Response.OutputStream.Write(reply.ToArray(), 0, CInt(reply.Length))
        context.Response.Close()
    End Sub

    ''' <summary>The form's definition: a DataSet written with its schema, one row per field.</summary>
    Private Function GetRegDefinition(ByVal licenseCode As String, ByVal language As String) As String
        Dim definition As New DataSet
        definition.ReadXml(Path.Combine(Folder, "RegDefinition.xml"))
        Dim text As New StringWriter
        definition.WriteXml(text, XmlWriteMode.WriteSchema)
        Return Crypt.Encrypt(text.ToString)
    End Function

    ''' <summary>The list data file of that name beside the stand-in, as it is.</summary>
    Private Function GetComboData(ByVal xmlFilename As String) As String
        Return Crypt.Encrypt(File.ReadAllText(Path.Combine(Folder, Path.GetFileName(Crypt.Decrypt(xmlFilename)))))
    End Function

    Private Function CheckUserName(ByVal username As String) As String
        Return Crypt.Encrypt(If(Registered(Crypt.Decrypt(username)).Any(), "YES", "NO"))
    End Function

    ''' <summary>
    ''' Stores the registration: each row's Fieldname and value, from the form's DataSet XML.
    ''' </summary>
    Private Function RegActivate(ByVal regData As String, ByVal actData As String) As String
        Dim form As New DataSet
        form.ReadXml(New StringReader(Crypt.Decrypt(regData)), XmlReadMode.ReadSchema)
        Dim registration As New XElement("Registration")
        For Each row As DataRow In form.Tables(0).Rows
            registration.Add(New XElement(XmlConvert.EncodeLocalName(row("Fieldname").ToString), row("value").ToString))
        Next
        Dim registrations As XDocument = Stored()
        registrations.Root.Add(registration)
        registrations.Save(RegistrationsFile)
        Return Crypt.Encrypt("OKAY")
    End Function

    Private Function RegisterExisting(ByVal username As String, ByVal password As String, ByVal licenseCode As String) As String
        Dim pUsername As String = Crypt.Decrypt(username), pPassword As String = Crypt.Decrypt(password)
        If pUsername = "" Or pPassword = "" Or Crypt.Decrypt(licenseCode) = "" Then Return Crypt.Encrypt("ERROR")
        Dim found As Boolean = Registered(pUsername).Any(Function(r) CStr(r.Element("password")) = pPassword)
        Return Crypt.Encrypt(If(found, "OKAY", "INVALID"))
    End Function

    Private Function Stored() As XDocument
        If File.Exists(RegistrationsFile) Then Return XDocument.Load(RegistrationsFile)
        Return New XDocument(New XElement("Registrations"))
    End Function

    ''' <summary>The stored registrations with that username.</summary>
    Private Function Registered(ByVal username As String) As IEnumerable(Of XElement)
        Return Stored().Root.Elements("Registration").Where(Function(r) username <> "" AndAlso String.Equals(CStr(r.Element("Username")), username, StringComparison.OrdinalIgnoreCase))
    End Function
End Module
