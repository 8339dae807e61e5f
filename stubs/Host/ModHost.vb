' Stand-in for the host program: it starts the SMS-communicator extension as the host does, and
' does no more. It is not the host's code.
Module ModHost
    ''' <summary>
    ''' Host.exe COUNTRY USERNAME PASSWORD REQUEST_FILE sends the file's batch from that account;
    ''' Host.exe COUNTRY configure configures. Income Management is installed when COUNTRY is UK.
    ''' </summary>
    Sub Main(ByVal sArgs() As String)
        Dim oSC As New CSessionContext
        Dim oExtension As IBBWebServiceExtension
        Dim oBatch As CSMSBatch

        If sArgs(0) = "UK" Then oSC.Products.Add(EBBProductTypes.BBProduct_Income_Management)
        oExtension = New SMSCommunicator.CService
        Console.WriteLine(oExtension.Name)
        Console.WriteLine(oExtension.Version)
        Console.WriteLine(oExtension.Verbiage)
        If sArgs(1) = "configure" Then
            Console.WriteLine(oExtension.InvokeConfiguration(0, oSC))
            Return
        End If
        oBatch = New CSMSBatch(sArgs(1), sArgs(2), File.ReadAllText(sArgs(3)))
        Console.WriteLine(oExtension.Invoke(0, oSC, oBatch))
        Console.WriteLine(oBatch.ResponseXML)
    End Sub
End Module
