Imports System.Net
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Posts one SOAP message to an AXL or RIS service of the call manager with Basic authentication.
''' Status keeps the outcome of the last request, so getCCmVersion can tell which URL answered.
''' </summary>
Friend Class SoapRequest

  Private Const SOAP_ENV As String = "http://schemas.xmlsoap.org/soap/envelope/"
  Private Const AXL_NS As String = "http://www.cisco.com/AXL/API/1.0"
  Private Const RIS_NS As String = "http://schemas.cisco.com/ast/soap/"

  Private m_url As String
  Private m_user As String
  Private m_password As String
  ''' <summary>
  ''' Stays Pending until the first doRequest ends; after that it holds Success or the status of the
  ''' last failure.
  ''' </summary>
  Private m_status As WebExceptionStatus = WebExceptionStatus.Pending

  Public Sub New(ByVal url As String, ByVal user As String, ByVal password As String)
    m_url = url
    m_user = user
    m_password = password
    ' Call managers use self-signed certificates, so every server certificate is accepted.
    ServicePointManager.ServerCertificateValidationCallback = AddressOf acceptCertificate
  End Sub

  Public ReadOnly Property Status() As WebExceptionStatus
    Get
      Return m_status
    End Get
  End Property

  ''' <summary>
  ''' ServicePointManager holds a single process-wide callback, so whichever instance was built last
  ''' sets the check for every HttpWebRequest in the process, including those made by other classes.
  ''' </summary>
  Private Shared Function acceptCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal errors As Security.SslPolicyErrors) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' A response of Nothing gets a new document. Any failure is logged under the caller's name and
  ''' gives False; an HTTP error answer (a SOAP fault too) leaves Status at ProtocolError.
  ''' </summary>
  Public Function doRequest(ByVal request As Xml.XmlDocument, ByRef response As Xml.XmlDocument, ByVal caller As String) As Boolean
    Try
      ' Each call creates a fresh request to m_url, so one instance can post any number of
      ' messages one after another.
      Dim web As HttpWebRequest = CType(WebRequest.Create(m_url), HttpWebRequest)
      Dim body() As Byte = Text.Encoding.UTF8.GetBytes(request.OuterXml)

      web.Method = "POST"
      web.ContentType = "text/xml; charset=utf-8"
      ' One connection per request: a pooled connection to a restarted server would fail the POST.
      web.KeepAlive = False
      ' The SOAPAction is the local name of the Body's first child, which is the operation element
      ' only when the document has the Body as the Envelope's first child, as createEnvelope
      ' builds it. For example, a getPhone message sends the header value "getPhone" with its
      ' quotes. A document without that shape throws here, which the catch turns into False with
      ' UnknownError.
      web.Headers.Add("SOAPAction", """" & request.DocumentElement.FirstChild.FirstChild.LocalName & """")
      web.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(m_user & ":" & m_password)))
      ' The length is the UTF-8 byte count, not the character count, so SQL text with non-ASCII
      ' characters is still announced correctly; it must be set before GetRequestStream.
      web.ContentLength = body.Length
      Using stream As IO.Stream = web.GetRequestStream()
        stream.Write(body, 0, body.Length)
      End Using

      ' GetResponse throws a WebException for an HTTP error status, so a SOAP fault answered with
      ' an error code reaches the catch instead of being parsed.
      Using answer As WebResponse = web.GetResponse()
        ' A document passed in by the caller is reused; Load replaces its whole content with the
        ' answer.
        If response Is Nothing Then response = New Xml.XmlDocument
        response.Load(answer.GetResponseStream())
      End Using
      m_status = WebExceptionStatus.Success
      Return True

    Catch ex As Exception
      ' Only web failures keep their own status; anything else, such as an answer that is not
      ' well-formed XML after a successful HTTP exchange, is reported as UnknownError rather than
      ' Success.
      If TypeOf ex Is WebException Then m_status = CType(ex, WebException).Status Else m_status = WebExceptionStatus.UnknownError
      Log.LogError(ex, "SoapRequest " & caller & " " & m_url, False)
      Return False
    End Try
  End Function

#Region "message builders"

  ''' <summary>
  ''' An envelope whose body holds the operation element; its child elements carry no namespace.
  ''' </summary>
  Private Shared Function createEnvelope(ByVal ns As String, ByVal operation As String, ByRef op As Xml.XmlElement) As Xml.XmlDocument
    Dim doc As New Xml.XmlDocument
    Dim env As Xml.XmlElement = doc.CreateElement("soapenv", "Envelope", SOAP_ENV)

    doc.AppendChild(env)
    ' op is returned through ByRef so the callers can append the operation's parameters; the
    ' operation element is the only child with the "ns" prefix bound to the service namespace.
    op = doc.CreateElement("ns", operation, ns)
    ' AppendChild returns the appended Body, so the chain puts the operation element inside the
    ' Body.
    env.AppendChild(doc.CreateElement("soapenv", "Body", SOAP_ENV)).AppendChild(op)
    Return doc
  End Function

  Private Shared Function addElement(ByVal parent As Xml.XmlElement, ByVal name As String, ByVal value As String) As Xml.XmlElement
    Dim el As Xml.XmlElement = parent.OwnerDocument.CreateElement(name)
    ' Passing Nothing leaves the element without content, which the builders use for container
    ' elements such as lines and CmSelectionCriteria.
    If Not value Is Nothing Then el.InnerText = value
    parent.AppendChild(el)
    Return el
  End Function

  Private Shared Function createAxlMessage(ByVal operation As String, ByVal name As String, ByVal value As String) As Xml.XmlDocument
    Dim op As Xml.XmlElement = Nothing
    Dim doc As Xml.XmlDocument = createEnvelope(AXL_NS, operation, op)
    addElement(op, name, value)
    Return doc
  End Function

  Public Shared Function createSoapMessage_executeQuerySql(ByVal sql As String) As Xml.XmlDocument
    Return createAxlMessage("executeSQLQuery", "sql", sql)
  End Function

  Public Shared Function createSoapMessage_executeUpdateSQL(ByVal sql As String) As Xml.XmlDocument
    Return createAxlMessage("executeSQLUpdate", "sql", sql)
  End Function

  Public Shared Function createSoapMessage_getPhone(ByVal phoneName As String) As Xml.XmlDocument
    Return createAxlMessage("getPhone", "phoneName", phoneName)
  End Function

  Public Shared Function createSoapMessage_doDeviceReset(ByVal deviceName As String) As Xml.XmlDocument
    Dim doc As Xml.XmlDocument = createAxlMessage("doDeviceReset", "deviceName", deviceName)
    ' DocumentElement.FirstChild.FirstChild is the operation element, so isHardReset is added
    ' after deviceName as a second parameter.
    addElement(doc.DocumentElement.FirstChild.FirstChild, "isHardReset", "true")
    Return doc
  End Function

  ''' <summary>
  ''' The calling search space is sent only when set (check-in/out); a line without a label is
  ''' sent without one.
  ''' </summary>
  Public Shared Function createSoapMessage_updatePhone(ByVal update As mod_glob.DeviceUpdate) As Xml.XmlDocument
    Dim op As Xml.XmlElement = Nothing
    Dim doc As Xml.XmlDocument = createEnvelope(AXL_NS, "updatePhone", op)
    Dim lines As Xml.XmlElement
    Dim line As Xml.XmlElement

    addElement(op, "name", update.MACAdresse)
    ' An empty or missing CSS leaves the element out, so the phone keeps the search space it
    ' already has.
    If Not String.IsNullOrEmpty(update.CSS) Then addElement(op, "callingSearchSpaceName", update.CSS)
    lines = addElement(op, "lines", Nothing)
    For Each l As mod_glob.LineUpdate In update.Lines
      line = addElement(lines, "line", Nothing)
      line.SetAttribute("index", l.index)
      If l.hasLabel Then addElement(line, "label", l.Label)
      addElement(line, "display", l.Display)
      ' The directory number is identified only through the uuid attribute of an otherwise empty
      ' dirn element.
      addElement(line, "dirn", Nothing).SetAttribute("uuid", l.DirNumber)
      addElement(line, "ringSetting", l.ringSetting)
      addElement(line, "e164Mask", l.E164Mask)
      addElement(line, "dialPlanWizardId", l.DialPlan)
      addElement(line, "mwlPolicy", l.MWLPolicy)
    Next
    Return doc
  End Function

  Private Shared Function createRisSoapMessage_selectCmDevice(ByVal selectBy As String, ByVal item As String) As Xml.XmlDocument
    Dim op As Xml.XmlElement = Nothing
    Dim doc As Xml.XmlDocument = createEnvelope(RIS_NS, "SelectCmDevice", op)
    Dim criteria As Xml.XmlElement

    addElement(op, "StateInfo", String.Empty)
    criteria = addElement(op, "CmSelectionCriteria", Nothing)
    ' The selection criteria are fixed: at most 200 devices, the Phone class, the fixed model
    ' value and only registered devices; only SelectBy and the item vary.
    addElement(criteria, "MaxReturnedDevices", "200")
    addElement(criteria, "Class", "Phone")
    addElement(criteria, "Model", "255")
    addElement(criteria, "Status", "Registered")
    addElement(criteria, "SelectBy", selectBy)
    addElement(addElement(addElement(criteria, "SelectItems", Nothing), "item", Nothing), "Item", item)
    Return doc
  End Function

  Public Shared Function createRisSoapMessage_selectCmDeviceByName(ByVal deviceName As String) As Xml.XmlDocument
    Return createRisSoapMessage_selectCmDevice("Name", deviceName)
  End Function

  Public Shared Function createRisSoapMessage_selectCmDeviceByIP(ByVal ip As String) As Xml.XmlDocument
    Return createRisSoapMessage_selectCmDevice("IPAddress", ip)
  End Function

#End Region

End Class
