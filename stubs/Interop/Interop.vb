' Stand-in for the host program: the parts of its type library that SMSCommunicator calls, and
' plain versions of the host's own session context and SMS batch. It is not the host's code.

Namespace Eltelix.PIA.RE7.BBInterfaces
    ''' <summary>
    ''' The host's session; the extension only passes it on.
    ''' </summary>
    Public Interface IBBSessionContext
    End Interface

    ''' <summary>
    ''' Makes objects in the session's apartment.
    ''' </summary>
    Public Interface IBBCOMRoomate
        Function CreateObjectInSameApartment(ByVal sProgID As String) As Object
    End Interface

    ''' <summary>
    ''' One batch of SMS messages with the account it is sent from.
    ''' </summary>
    Public Interface IBBSMSSpongeSendReceive
        ReadOnly Property ClientID() As String
        ReadOnly Property Password() As String
        ReadOnly Property RequestXML() As String
        Property ResponseXML() As String
    End Interface

    Public Enum EBBProductTypes
        BBProduct_Income_Management = 1
    End Enum
End Namespace

Namespace Eltelix.PIA.RE7.RELibB
    ''' <summary>
    ''' The host's common code; it answers which products the session's installation has.
    ''' </summary>
    <ProgId("RELibB7.CCommonCode")> _
    Public Class CCommonCode
        Private moSC As HostObjects.CSessionContext

        Public Sub Init(ByVal oSC As Object)
            moSC = oSC
        End Sub

        Public Function ProductIs(ByVal eProduct As EBBProductTypes) As Boolean
            Return moSC.Products.Contains(eProduct)
        End Function

        Public Sub CloseDown()
            moSC = Nothing
        End Sub
    End Class
End Namespace

Namespace WSECore
    Public Enum WSEExtensionTypes
        WSEExtensionTypeSMSCommunicator = 1
    End Enum

    ''' <summary>
    ''' What the host calls on a web-service extension.
    ''' </summary>
    Public Interface IBBWebServiceExtension
        Function AdditionalFileCount() As Integer
        Function AdditionalFileName(ByVal iFileIndex As Integer) As String
        Function AdditonalInfoStrings(ByVal i As Integer) As String
        Sub CloseDown()
        Function ExtensionType() As WSEExtensionTypes
        Function ID() As String
        Function Invoke(ByVal iHwnd As Integer, ByVal oSC As Object, Optional ByVal oDataObject As Object = Nothing, Optional ByVal sMenuTag As String = "", Optional ByVal oDoc As Object = Nothing) As Boolean
        Function InvokeConfiguration(ByVal iHwnd As Integer, ByVal oSC As Object) As Boolean
        Function InvokeUsageStatistics(ByVal iHwnd As Integer, ByVal oSC As Object) As Boolean
        Function MenuItemCount() As Integer
        Function MenuTag(ByVal i As Integer) As String
        Function MenuText(ByVal i As Integer) As String
        Function MoreInfoURL() As String
        Function Name() As String
        Function ProductIsRequirementCount() As Integer
        Function ProductIsRequirement(ByVal i As Integer) As Integer
        Function SupportsConfiguration() As Boolean
        Function SupportsUsageStatistics() As Boolean
        Function Verbiage() As String
        Function Version() As String
    End Interface
End Namespace

Namespace HostObjects
    ''' <summary>
    ''' The host's session: the products installed, and objects made by ProgId.
    ''' </summary>
    Public Class CSessionContext
        Implements IBBSessionContext, IBBCOMRoomate

        Public ReadOnly Products As New List(Of EBBProductTypes)

        Public Function CreateObjectInSameApartment(ByVal sProgID As String) As Object Implements IBBCOMRoomate.CreateObjectInSameApartment
            Return CreateObject(sProgID)
        End Function
    End Class

    ''' <summary>
    ''' The host's batch: the account and the request it fills in, and the answer it keeps.
    ''' </summary>
    Public Class CSMSBatch
        Implements IBBSMSSpongeSendReceive

        Private msClientID As String
        Private msPassword As String
        Private msRequestXML As String
        Private msResponseXML As String = ""

        Public Sub New(ByVal sClientID As String, ByVal sPassword As String, ByVal sRequestXML As String)
            msClientID = sClientID
            msPassword = sPassword
            msRequestXML = sRequestXML
        End Sub

        Public ReadOnly Property ClientID() As String Implements IBBSMSSpongeSendReceive.ClientID
            Get
                Return msClientID
            End Get
        End Property

        Public ReadOnly Property Password() As String Implements IBBSMSSpongeSendReceive.Password
            Get
                Return msPassword
            End Get
        End Property

        Public ReadOnly Property RequestXML() As String Implements IBBSMSSpongeSendReceive.RequestXML
            Get
                Return msRequestXML
            End Get
        End Property

        Public Property ResponseXML() As String Implements IBBSMSSpongeSendReceive.ResponseXML
            Get
                Return msResponseXML
            End Get
            Set(ByVal sResponse As String)
                msResponseXML = sResponse
            End Set
        End Property
    End Class
End Namespace
