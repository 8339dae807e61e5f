' Posts XML requests over HTTP to the gateway URL held in settings and stores the answers on a
' batch object. SendRequestToSponge copies the batch's client ID and password into fields and
' posts a credential check built by CreateXMLCheckConnection. Only when that answer equals SUCCESS
' does it post the batch's own request XML. Each post goes through PostXml, which builds a fresh
' request with CreateHttpRequest, so Processor must be set before sending.
Imports System.IO
Imports System.Xml
Imports System.Net
Imports Eltelix.PIA.RE7.BBInterfaces

Public Class CSendReceive
    ''' <summary>
    ''' Replaced by a new request on every post, because an HttpWebRequest can be sent only once.
    ''' </summary>
    Private moHttpRequest As HttpWebRequest
    Private moHttpResponse As HttpWebResponse
    Dim _mosc As IBBSessionContext
    Private m_oProcessor As IBBSMSSpongeSendReceive
    ''' <summary>
    ''' Copied from the batch at the start of each send and used both in the check XML and as the
    ''' proxy credentials, so both are Nothing until then.
    ''' </summary>
    Private msClienID As String
    Private msPwd As String

    Friend Sub init(ByVal osc As Eltelix.PIA.RE7.BBInterfaces.IBBSessionContext, ByVal o As Object)
        _mosc = osc
    End Sub
    Friend Function CreateHttpRequest() As Boolean
        Dim sRequest As String
        moHttpRequest = Nothing
        sRequest = My.Settings.GatewayURL
        moHttpRequest = HttpWebRequest.Create(sRequest)

        moHttpRequest.Method = "POST"
        moHttpRequest.ContentType = "text/xml; charset=UTF-8"
        ' Takes the credentials that SendRequestToSponge read from the batch; if this is called
        ' before that, the pair holds Nothing.
        moHttpRequest.Proxy.Credentials _
        = New NetworkCredential(msClienID, msPwd)
        CreateHttpRequest = True
    End Function
    Private Function CreateXMLCheckConnection() As String
        Dim action As XmlElement
        Dim pwd As XmlElement
        Dim user As XmlElement
        Dim root As XmlElement
        Dim doc As New XmlDocument()
        Dim sXml As String = ""

        root = doc.CreateElement("tg_request")
        user = doc.CreateElement("username")
        user.InnerText = msClienID
        pwd = doc.CreateElement("password")
        pwd.InnerText = msPwd
        action = doc.CreateElement("check_action")
        ' The check comes out as one line with no XML declaration. For example, user "a" and
        ' password "b&c" give
        ' <tg_request><username>a</username><password>b&amp;c</password><check_action>1</check_action></tg_request>,
        ' because InnerText escapes the ampersand.
        action.InnerText = "1"
        root.AppendChild(user)
        root.AppendChild(pwd)
        root.AppendChild(action)
        doc.AppendChild(root)
        sXml = doc.InnerXml
        root = Nothing
        user = Nothing
        pwd = Nothing
        action = Nothing
        doc = Nothing
        Return sXml
    End Function
    ''' <summary>
    ''' Checks the batch's account with the gateway, then posts the batch's request. The gateway's
    ''' answer goes to the batch either way; False when the check's answer is not SUCCESS, and then
    ''' nothing more is posted.
    ''' </summary>
    Friend Function SendRequestToSponge() As Boolean
        Dim sResponse As String

        msClienID = m_oProcessor.ClientID
        msPwd = m_oProcessor.Password
        sResponse = PostXml(CreateXMLCheckConnection())
        If sResponse <> SUCCESS Then
            m_oProcessor.ResponseXML = sResponse
            Return False
        End If
        m_oProcessor.ResponseXML = PostXml(m_oProcessor.RequestXML)
        Return True
    End Function
    ''' <summary>
    ''' Posts sXml on a new request and returns the gateway's answer as text.
    ''' </summary>
    Private Function PostXml(ByVal sXml As String) As String
        Dim oWriter As StreamWriter
        Dim oReader As StreamReader
        Dim sResponse As String

        CreateHttpRequest()
        oWriter = New StreamWriter(moHttpRequest.GetRequestStream())
        oWriter.Write(sXml)
        ' Closing the writer flushes the XML into the request stream, and that has to happen
        ' before GetResponse sends the request.
        oWriter.Close()
        ' A non-success HTTP status makes GetResponse throw, and that exception reaches the caller
        ' with no answer stored on the batch.
        moHttpResponse = moHttpRequest.GetResponse()
        oReader = New StreamReader(moHttpResponse.GetResponseStream())
        sResponse = oReader.ReadToEnd()
        oReader.Close()
        moHttpResponse.Close()
        Return sResponse
    End Function
    Friend Property Processor As IBBSMSSpongeSendReceive
        Get
            Return m_oProcessor
        End Get
        Set(ByVal oSendSMS As IBBSMSSpongeSendReceive)
            m_oProcessor = oSendSMS
        End Set
    End Property

End Class
