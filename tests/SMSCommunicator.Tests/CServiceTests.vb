''' <summary>
''' The jobs of the extension, each through CService as the host calls it, with the host's and the
''' gateway's stand-ins.
''' </summary>
Public Class CServiceTests
    Private Const GATEWAY_URL As String = "http://127.0.0.1:8741/web_service/web/index.php"
    ' Nothing listens here, so any post throws.
    Private Const NO_GATEWAY_URL As String = "http://127.0.0.1:8742/web_service/web/index.php"
    Private Const REQUEST_XML As String = "<tg_request><username>demo</username><password>secret</password>" &
        "<message><to>447700900001</to><text>Hello</text></message>" &
        "<message><to>447700900002</to><text>Bye</text></message></tg_request>"

    Private Shared Function NewSession(ByVal bUK As Boolean) As CSessionContext
        Dim oSC As New CSessionContext

        ' CCommonCode.ProductIs reads this list, so adding Income Management is what makes the
        ' session count as a UK installation.
        If bUK Then oSC.Products.Add(EBBProductTypes.BBProduct_Income_Management)
        Return oSC
    End Function

    ''' <summary>
    ''' Points the extension at sURL. Under vstest My.Settings reads another config file, so the
    ''' setting is made here.
    ''' </summary>
    Private Shared Sub UseGateway(ByVal sURL As String)
        ' The value goes on the shared Default instance and stays for later tests in the same
        ' process, so each test that invokes the extension sets it first.
        Global.SMSCommunicator.My.MySettings.Default("GatewayURL") = sURL
    End Sub

    ''' <summary>
    ''' Invokes the extension with a batch from sPwd while the gateway's stand-in serves the account
    ''' demo/secret; returns the lines the gateway delivered.
    ''' </summary>
    Private Shared Function SendThroughGateway(ByVal oService As SMSCommunicator.CService, ByVal oBatch As CSMSBatch, ByRef bReturn As Boolean) As String
        Dim oOut As New StringWriter
        Dim oListener As Net.HttpListener

        UseGateway(GATEWAY_URL)
        ' The listener starts before Invoke, so the post finds it. Delivered lines collect in
        ' oOut.
        oListener = ModGateway.Serve(GATEWAY_URL & "/", "demo", "secret", oOut)
        Try
            ' The hwnd 7 is checked afterwards through Handle.
            bReturn = oService.Invoke(7, NewSession(True), oBatch)
        Finally
            oListener.Close()
        End Try
        Return oOut.ToString()
    End Function

    ''' <summary>
    ''' Runs oInvoke while a background thread waits for its message box and closes it; returns
    ''' what oInvoke returned, and the box's caption in sCaption.
    ''' </summary>
    Private Shared Function CloseBoxOf(ByVal oInvoke As Func(Of Boolean), ByRef sCaption As String) As Boolean
        Dim sText As String = Nothing
        Dim bReturn As Boolean
        Dim oCloser As New Threading.Thread(
            Sub()
                Dim oForm As Form = Nothing
                ' The form needs a window handle before Invoke can marshal a call to the thread
                ' that shows it.
                Do While oForm Is Nothing OrElse Not oForm.IsHandleCreated
                    Threading.Thread.Sleep(50)
                    If Application.OpenForms.Count > 0 Then oForm = Application.OpenForms(0)
                Loop
                ' Invoke runs the read and the Close on the form's own thread, where the form has
                ' to be closed.
                oForm.Invoke(Sub()
                                 sText = oForm.Text
                                 oForm.Close()
                             End Sub)
            End Sub)

        oCloser.IsBackground = True
        oCloser.Start()
        ' oInvoke runs on the test thread and returns only once the closer has shut its box.
        bReturn = oInvoke()
        ' Join makes sure sText has been written before it is read.
        oCloser.Join()
        sCaption = sText
        Return bReturn
    End Function

    <Fact>
    Public Sub DescribesItselfToTheHost()
        Dim oService As New SMSCommunicator.CService

        Assert.Equal("SMSCommunicator (tm)", oService.Name())
        Assert.Equal(" Service to communicate with Sponge SMSCommunicator service.", oService.Verbiage())
        Assert.Equal(GetType(SMSCommunicator.CService).Assembly.GetName().Version.ToString(), oService.Version())
        Assert.Equal(WSECore.WSEExtensionTypes.WSEExtensionTypeSMSCommunicator, oService.ExtensionType())
        Assert.Equal(1, oService.ProductIsRequirementCount())
        Assert.Equal(CInt(EBBProductTypes.BBProduct_Income_Management), oService.ProductIsRequirement(1))
        Assert.Equal(1, oService.MenuItemCount())
        Assert.True(oService.SupportsConfiguration())
        Assert.False(oService.SupportsUsageStatistics())
        Assert.False(oService.InvokeUsageStatistics(0, NewSession(True)))
    End Sub

    <Fact>
    Public Sub SendsABatchThroughTheGateway()
        Dim oService As New SMSCommunicator.CService
        Dim oBatch As New CSMSBatch("demo", "secret", REQUEST_XML)
        Dim bReturn As Boolean
        Dim sDelivered As String

        sDelivered = SendThroughGateway(oService, oBatch, bReturn)

        Assert.True(bReturn)
        Assert.Contains("SMS to 447700900001: Hello", sDelivered)
        Assert.Contains("SMS to 447700900002: Bye", sDelivered)
        ' The extension is expected to store the gateway's answer in ResponseXML unchanged.
        Assert.Equal("<tg_response><message><to>447700900001</to><status>SENT</status></message>" &
                     "<message><to>447700900002</to><status>SENT</status></message></tg_response>", oBatch.ResponseXML)
        ' Handle keeps the hwnd given to Invoke, as an IntPtr.
        Assert.Equal(New IntPtr(7), oService.Handle)
    End Sub

    <Fact>
    Public Sub RefusesAnAccountTheGatewayDoesNotKnow()
        Dim oBatch As New CSMSBatch("demo", "wrong", REQUEST_XML)
        ' bReturn starts True, so the False assertion shows that Invoke set it.
        Dim bReturn As Boolean = True
        Dim sDelivered As String

        sDelivered = SendThroughGateway(New SMSCommunicator.CService, oBatch, bReturn)

        Assert.False(bReturn)
        Assert.Equal("", sDelivered)
        Assert.StartsWith("ERROR", oBatch.ResponseXML)
    End Sub

    <Fact>
    Public Sub RefusesANonUKInstallation()
        Dim oService As New SMSCommunicator.CService
        Dim oBatch As New CSMSBatch("demo", "secret", REQUEST_XML)
        Dim sCaption As String = Nothing

        ' Nothing listens at this URL. A refusal that ends the test without an exception therefore
        ' comes without any post.
        UseGateway(NO_GATEWAY_URL)
        Assert.False(CloseBoxOf(Function() oService.Invoke(0, NewSession(False), oBatch), sCaption))
        Assert.Equal("SMSCommunicator", sCaption)
        ' "" is the value CSMSBatch starts with, so nothing was written back.
        Assert.Equal("", oBatch.ResponseXML)
        ' The caption is reset so the next check reads the second box, not the first.
        sCaption = Nothing
        Assert.False(CloseBoxOf(Function() oService.InvokeConfiguration(0, NewSession(False)), sCaption))
        Assert.Equal("SMSCommunicator", sCaption)
    End Sub

    <Fact>
    Public Sub ConfiguresAUKInstallationAndKeepsTheHostsWindow()
        Dim oService As New SMSCommunicator.CService

        ' Only the kept hwnd is asserted. Nothing listens at this gateway URL during
        ' configuration.
        UseGateway(NO_GATEWAY_URL)
        oService.InvokeConfiguration(42, NewSession(True))

        Assert.Equal(New IntPtr(42), oService.Handle)
    End Sub

    <Fact>
    Public Sub LeasesForADayRenewedOnEachCall()
        Dim oLease As Runtime.Remoting.Lifetime.ILease

        oLease = New SMSCommunicator.CService().InitializeLifetimeService()

        ' 1440 minutes is one day. Each call renews the lease for 20 minutes.
        Assert.Equal(TimeSpan.FromMinutes(1440), oLease.InitialLeaseTime)
        Assert.Equal(TimeSpan.FromMinutes(1440), oLease.SponsorshipTimeout)
        Assert.Equal(TimeSpan.FromMinutes(20), oLease.RenewOnCallTime)
    End Sub
End Class
