' Stand-in for the SMS gateway server: it checks the account of each posted tg_request, answers
' a connection check with "OK", and delivers messages by printing them. It is not the gateway's code.
Public Module ModGateway
    ''' <summary>
    ''' Gateway.exe URL USERNAME PASSWORD serves until it is stopped.
    ''' </summary>
    Sub Main(ByVal sArgs() As String)
        Serve(sArgs(0), sArgs(1), sArgs(2), Console.Out)
        Console.WriteLine("Listening on " & sArgs(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening on sURL (ending with /) for the account sUser and sPwd and answers each
    ''' request on a background thread until the listener is closed. Delivered messages are
    ''' written to oOut, one line each.
    ''' </summary>
    Public Function Serve(ByVal sURL As String, ByVal sUser As String, ByVal sPwd As String, ByVal oOut As TextWriter) As HttpListener
        Dim oListener As New HttpListener
        Dim oThread As Threading.Thread

        oListener.Prefixes.Add(sURL)
        oListener.Start()
        oThread = New Threading.Thread(Sub() Listen(oListener, sUser, sPwd, oOut))
        oThread.IsBackground = True
        oThread.Start()
        Return oListener
    End Function

    Private Sub Listen(ByVal oListener As HttpListener, ByVal sUser As String, ByVal sPwd As String, ByVal oOut As TextWriter)
        Dim oContext As HttpListenerContext
        Dim oReader As StreamReader
        Dim oWriter As StreamWriter
        Dim sAnswer As String

        Do While oListener.IsListening
            Try
                oContext = oListener.GetContext()
            Catch ex As HttpListenerException
                Exit Do
            Catch ex As ObjectDisposedException
                Exit Do
            End Try
            oReader = New StreamReader(oContext.Request.InputStream)
            sAnswer = Answer(oReader.ReadToEnd(), sUser, sPwd, oOut)
            oWriter = New StreamWriter(oContext.Response.OutputStream)
            oWriter.Write(sAnswer)
            oWriter.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The answer to one tg_request: a refusal for another account, "OK" for a connection check,
    ''' else a tg_response that lists each message's to with status SENT.
    ''' </summary>
    Private Function Answer(ByVal sXml As String, ByVal sUser As String, ByVal sPwd As String, ByVal oOut As TextWriter) As String
        Dim oDoc As New XmlDocument
        Dim oResponse As New XmlDocument
        Dim oRoot As XmlElement
        Dim oMessage As XmlElement
        Dim oNode As XmlNode

        oDoc.LoadXml(sXml)
        If oDoc.SelectSingleNode("/tg_request/username")?.InnerText <> sUser _
            OrElse oDoc.SelectSingleNode("/tg_request/password")?.InnerText <> sPwd Then
            Return "ERROR: unknown username or password"
        End If
        If oDoc.SelectSingleNode("/tg_request/check_action")?.InnerText = "1" Then Return "OK"

        oRoot = oResponse.AppendChild(oResponse.CreateElement("tg_response"))
        For Each oNode In oDoc.SelectNodes("/tg_request/message")
            oOut.WriteLine("SMS to " & oNode("to").InnerText & ": " & oNode("text").InnerText)
            oMessage = oRoot.AppendChild(oResponse.CreateElement("message"))
            oMessage.AppendChild(oResponse.CreateElement("to")).InnerText = oNode("to").InnerText
            oMessage.AppendChild(oResponse.CreateElement("status")).InnerText = "SENT"
        Next
        oOut.Flush()
        Return oResponse.OuterXml
    End Function
End Module
