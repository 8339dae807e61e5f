' Presents the SMS send-receive component to the host as a web service extension and returns fixed
' values for the name, menu, product and configuration queries. Invoke does the work. It records
' the host window handle, confirms through a COM helper that the Income Management product is
' present, then hands the batch object to a new CSendReceive and returns that object's result. The
' constructor fills the shared AppTitle from the assembly title, and the name, description and
' message texts all read it. A long lease keeps the object reachable across remoting boundaries.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Eltelix.PIA.RE7.BBInterfaces
Imports Eltelix.PIA.RE7.RELibB
Imports WSECore
Imports System.Windows.Forms

Public NotInheritable Class CService
    Inherits MarshalByRefObject
    Implements IBBWebServiceExtension, IWin32Window

    ' IBBWebserviceExtension interface

    Private _sc As IBBSessionContext
    ''' <summary>
    ''' Window handle passed in by the latest Invoke or InvokeConfiguration, exposed through
    ''' IWin32Window.Handle.
    ''' </summary>
    Private _hwnd As Integer
    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease
        lease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
        ' Lease times can be set only while the lease is still Initial. 1440 minutes keeps an idle
        ' object alive for a day, and each remote call extends the lease to at least 20 minutes.
        If (lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial) Then
            lease.InitialLeaseTime = System.TimeSpan.FromMinutes(1440)
            lease.SponsorshipTimeout = System.TimeSpan.FromMinutes(1440)
            lease.RenewOnCallTime = System.TimeSpan.FromMinutes(20)
        End If
        Return lease
    End Function
    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return New IntPtr(_hwnd)
        End Get
    End Property


    Public Function AdditionalFileCount() As Integer Implements WSECore.IBBWebServiceExtension.AdditionalFileCount
        Return 0
    End Function

    Public Function AdditionalFileName(ByVal iFileIndex As Integer) As String Implements WSECore.IBBWebServiceExtension.AdditionalFileName
        Return ""
    End Function

    Public Function AdditonalInfoStrings(ByVal i As Integer) As String Implements WSECore.IBBWebServiceExtension.AdditonalInfoStrings
        Return ""
    End Function

    Public Sub CloseDown() Implements WSECore.IBBWebServiceExtension.CloseDown

    End Sub

    Public Function ExtensionType() As WSECore.WSEExtensionTypes Implements WSECore.IBBWebServiceExtension.ExtensionType
        ' Tells the host that this extension acts as an SMS communicator.
        Return WSEExtensionTypes.WSEExtensionTypeSMSCommunicator
    End Function

    Public Function ID() As String Implements WSECore.IBBWebServiceExtension.ID
        ID = "978915c9-3974-4830-9fa5-2f5d1b57a170"
    End Function

    Public Function Invoke(ByVal iHwnd As Integer, ByVal oSC As Object, Optional ByVal oDataObject As Object = Nothing, Optional ByVal sMenuTag As String = "", Optional ByVal oDoc As Object = Nothing) As Boolean Implements WSECore.IBBWebServiceExtension.Invoke
        Dim bReturn As Boolean = False
        Dim oSendSMS As CSendReceive

        _hwnd = iHwnd
        ' oSC arrives as Object and is converted to the session context when UKSystem is called.
        ' On an incompatible install the user sees a message and False is returned before anything
        ' is sent.
        If Not UKSystem(oSC) Then
            MsgBox(AppTitle & " is not compatible with the current installed country.", MsgBoxStyle.Information, AppTitle)
            Return False
        End If

        oSendSMS = New CSendReceive
        ' oDataObject must implement the batch interface, because it is converted when assigned to
        ' Processor. It supplies the credentials and request XML and receives the gateway's
        ' answer.
        oSendSMS.Processor = oDataObject    'set the reference to the batch object
        ' False means the credential check failed, and the batch then holds the check's answer
        ' instead of an answer to its request.
        bReturn = oSendSMS.SendRequestToSponge 'process the messages
        oSendSMS = Nothing
        Return bReturn
    End Function

    Public Function InvokeConfiguration(ByVal iHwnd As Integer, ByVal oSC As Object) As Boolean Implements WSECore.IBBWebServiceExtension.InvokeConfiguration
        _hwnd = iHwnd
        If Not UKSystem(oSC) Then
            MsgBox(AppTitle & " is not compatible with the current installed country.", MsgBoxStyle.Information, AppTitle)
            Return False
        End If

    End Function
    Public Function MenuItemCount() As Integer Implements WSECore.IBBWebServiceExtension.MenuItemCount
        Return 1
    End Function

    Public Function MenuTag(ByVal i As Integer) As String Implements WSECore.IBBWebServiceExtension.MenuTag
        Select Case i
            Case 1
                Return ""
        End Select
        Return ""
    End Function

    Public Function MenuText(ByVal i As Integer) As String Implements WSECore.IBBWebServiceExtension.MenuText
        Select Case i
            Case 1
                Return ""
        End Select
        Return ""
    End Function

    Public Function MoreInfoURL() As String Implements WSECore.IBBWebServiceExtension.MoreInfoURL
        Return "http://www.vendor.example/app/scanstore.aspx"
    End Function

    Public Function Name() As String Implements WSECore.IBBWebServiceExtension.Name
        Return AppTitle & " (tm)"
    End Function

    Public Function ProductIsRequirementCount() As Integer Implements WSECore.IBBWebServiceExtension.ProductIsRequirementCount
        Return 1
    End Function

    ''' <summary>
    ''' Only index 1 is answered; any other index returns the Integer default of 0.
    ''' </summary>
    Public Function ProductIsRequirement(ByVal i As Integer) As Integer Implements WSECore.IBBWebServiceExtension.ProductIsRequirement
        Select Case i
            Case 1
                Return EBBProductTypes.BBProduct_Income_Management
        End Select
    End Function

    Public Function SupportsConfiguration() As Boolean Implements WSECore.IBBWebServiceExtension.SupportsConfiguration
        SupportsConfiguration = True
    End Function

    Public Function SupportsUsageStatistics() As Boolean Implements WSECore.IBBWebServiceExtension.SupportsUsageStatistics
        Return False
    End Function

    Public Function Verbiage() As String Implements WSECore.IBBWebServiceExtension.Verbiage
        Return " Service to communicate with Sponge " & AppTitle & " service."
    End Function

    Public Function Version() As String Implements WSECore.IBBWebServiceExtension.Version
        ' Reports the executing assembly's four-part version number as text.
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function

    ''' <summary>
    ''' Creates the host's common-code helper in the session's apartment, asks it whether the
    ''' product is Income Management, and shuts it down before returning the answer.
    ''' </summary>
    Private Function UKSystem(ByVal oSC As Eltelix.PIA.RE7.BBInterfaces.IBBSessionContext) As Boolean
        Dim oCommon As CCommonCode
        Dim bUKSystem As Boolean

        oCommon = SafeComNew(oSC, "RELibB7.CCommonCode")
        oCommon.Init(oSC)
        bUKSystem = oCommon.ProductIs(EBBProductTypes.BBProduct_Income_Management)
        oCommon.CloseDown()
        ' Releasing here frees a COM object at once instead of waiting for garbage collection.
        If Marshal.IsComObject(oCommon) Then Marshal.ReleaseComObject(oCommon)
        oCommon = Nothing
        Return bUKSystem
    End Function

    Public Sub New()
        Dim oAssembly As Assembly
        Dim oTitle As AssemblyTitleAttribute

        ' AppTitle lives in a module, so every new CService writes the same title again for all of
        ' its readers.
        oAssembly = System.Reflection.Assembly.GetExecutingAssembly
        oTitle = Attribute.GetCustomAttribute(oAssembly, GetType(AssemblyTitleAttribute))
        AppTitle = oTitle.Title
    End Sub

#Region "Not used in .Net"
    Public Function InvokeUsageStatistics(ByVal iHwnd As Integer, ByVal oSC As Object) As Boolean Implements WSECore.IBBWebServiceExtension.InvokeUsageStatistics
        Return False    'not implemented in .Net
    End Function
#End Region
End Class
