' Holds helpers shared by the extension. They create COM objects in the session's apartment, read
' registry values, read typed attributes from late-bound elements, copy embedded resources into
' the application folder, and read string and date fields from data rows. The module also owns the
' application title, which CService sets and the other classes read. Bad input mostly surfaces as
' an exception in the caller, except in RegValue, which reports errors through ErrInfo.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Eltelix.PIA.RE7.BBInterfaces
Imports Eltelix.PIA.RE7.RELibB
Imports Microsoft.Win32

Module Utils
    ''' <summary>
    ''' Chooses how getSafeAttr converts attribute text. Numbering starts at 1, so 0 or any other
    ''' unlisted value gives an empty string.
    ''' </summary>
    Public Enum gsaTypeConvs
        gsa_String = 1
        gsa_Numeric = 2
        gsa_Bool = 3
    End Enum
    Public Function SafeComNew(ByVal oSC As IBBSessionContext, ByVal sProgID As String, _
                    Optional ByVal bInitialize As Boolean = True) As Object

        Dim oRmt As IBBCOMRoomate
        Dim obj As Object

        oRmt = oSC

        '-- Instantiate the component in the SAME APARTMENT as the session context
        '-- was instantiated! Extremely important in Thin Client scenarios.
        obj = oRmt.CreateObjectInSameApartment(sProgID)

        ' Init is called late bound on the new object with the same session context. Pass
        ' bInitialize as False to skip that call.
        If bInitialize Then obj.Init(oSC)

        Return obj

    End Function

    Public Function RegValue(ByVal Hive As Microsoft.Win32.RegistryHive, _
                ByVal Key As String, _
                ByVal ValueName As String, _
                Optional ByRef ErrInfo As String = "") As String

        '========================================================================
        '-- Purpose: Retrieves the requested registry value
        '-- Inputs:  Hive     - A valid Win32 registry root key
        '--          Key      - The requested registry key
        '--          ValueName- The requested registry key value
        '--          ErrInfo  - Any errors found retrieving the registry value
        '-- Updated: 03/05/2004
        '-- Notes:   Works for LocalMachine, CurrentUser, ClassesRoot,
        '--         CurrentConfig, and DynData root keys
        '========================================================================
        Dim oWinReg As Microsoft.Win32.RegistryKey = Registry.LocalMachine
        Dim oSubKey As Microsoft.Win32.RegistryKey
        Dim sValue As String = ""

        '-- Get the requested root hive
        Select Case Hive
            ' A hive that is not listed keeps the LocalMachine default set at its declaration.
            Case Microsoft.Win32.RegistryHive.ClassesRoot
                oWinReg = Registry.ClassesRoot
            Case Microsoft.Win32.RegistryHive.CurrentConfig
                oWinReg = Registry.CurrentConfig
            Case Microsoft.Win32.RegistryHive.CurrentUser
                oWinReg = Registry.CurrentUser
            Case Microsoft.Win32.RegistryHive.DynData
                oWinReg = Registry.DynData
            Case Microsoft.Win32.RegistryHive.LocalMachine
                oWinReg = Registry.LocalMachine
            Case Microsoft.Win32.RegistryHive.PerformanceData
                oWinReg = Registry.PerformanceData
            Case Microsoft.Win32.RegistryHive.Users
                oWinReg = Registry.Users
        End Select

        '-- Get the requested subkey
        Try
            ' A missing key gives Nothing rather than an error, so the result is empty and Finally
            ' sets ErrInfo to the no-value message.
            oSubKey = oWinReg.OpenSubKey(Key)
            If Not oSubKey Is Nothing Then
                '-- Get the requested key value
                sValue = oSubKey.GetValue(ValueName)
            End If

        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            If Not oSubKey Is Nothing Then oSubKey.Close()
            ' If the caller passes in a non-empty ErrInfo, this message is suppressed, because the
            ' test runs before ErrInfo is overwritten. A value that exists but holds empty text is
            ' also treated as not found.
            If ErrInfo = "" AndAlso sValue = "" Then
                ErrInfo = "No value found for requested registry key."
            End If
        End Try

        ' GetValue returns Nothing for an absent value name, and this turns it into an empty
        ' string.
        If sValue Is Nothing Then
            Return ""
        End If
        Return sValue

    End Function

    Public Function getSafeAttr(ByVal oel As Object, ByVal sAttrName As String, _
                    Optional ByVal lTypConv As gsaTypeConvs = gsaTypeConvs.gsa_String) As Object
        Dim s As String
        If (oel Is Nothing) Then
            getSafeAttr = ""
            Return getSafeAttr
        End If
        ' getAttribute is late bound, so oel can be any object that has that method. A DBNull or
        ' Nothing attribute both end up as an empty string.
        If TypeOf oel.getAttribute(sAttrName) Is DBNull Then
            s = ""
        Else
            s = CStr(oel.getAttribute(sAttrName)) & ""
        End If
        ' For example, text "42" with gsa_Numeric gives the Long 42, empty text gives 0, and
        ' "True" with gsa_Bool gives True. Text that does not convert makes CLng or CBool throw.
        Select Case lTypConv
            Case gsaTypeConvs.gsa_Numeric
                If (Len(s) > 0) Then getSafeAttr = CLng(s) Else getSafeAttr = 0
            Case gsaTypeConvs.gsa_String
                getSafeAttr = s
            Case gsaTypeConvs.gsa_Bool
                If (Len(s) > 0) Then getSafeAttr = CBool(s) Else getSafeAttr = False
            Case Else
                getSafeAttr = ""
        End Select
    End Function
    Public Sub extractBinaryResource(ByVal o As Object, ByVal sResource As String)
        Dim reader As BinaryReader
        Dim binarystreamwriter As FileStream
        Dim binwriter As BinaryWriter
        Dim manifeststream As System.IO.Stream
        Dim bytestowrite() As Byte

        ' The resource is looked up under o's type namespace plus the name, so o must belong to
        ' the namespace the resource was embedded under. An unknown name yields Nothing, and the
        ' BinaryReader constructor then throws.
        manifeststream = Assembly.GetExecutingAssembly().GetManifestResourceStream(o.GetType().Namespace & "." & sResource)
        reader = New BinaryReader(manifeststream)

        'Read each of the entries in the reader that is on the stream
        'and write the binary output to the hard disk to a specific 
        'directory.
        binarystreamwriter = New FileStream(AppDomain.CurrentDomain.BaseDirectory & "\" & sResource, FileMode.Create, FileAccess.Write, FileShare.Write)

        ' The output file takes the bare resource name without the namespace, and FileMode.Create
        ' replaces any older copy.
        binwriter = New BinaryWriter(binarystreamwriter)
        ReDim bytestowrite(manifeststream.Length)
        bytestowrite = reader.ReadBytes(manifeststream.Length)

        'Write the output file.
        binwriter.Write(bytestowrite)
        reader.Close()
        binarystreamwriter.Close()
        binwriter.Close()
    End Sub
    Public Function extractTextResource(ByVal o As Object, ByVal sResource As String) As String
        Dim manifeststream As Stream
        Dim reader As StreamReader
        Dim writer As StreamWriter
        Dim completeFileName As String
        Dim sText As String

        sText = o.GetType().Namespace & "." & sResource
        ' Unlike extractBinaryResource, this writes the file under the namespace-qualified name
        ' and returns that full path to the caller.
        completeFileName = AppDomain.CurrentDomain.BaseDirectory & "\" & sText

        manifeststream = Assembly.GetExecutingAssembly().GetManifestResourceStream(sText)
        reader = New StreamReader(manifeststream)
        writer = New StreamWriter(completeFileName)

        writer.Write(reader.ReadToEnd())
        reader.Close()
        writer.Close()
        extractTextResource = completeFileName
    End Function

    Public Function GetStringValue(ByVal dr As DataRow, ByVal sField As String) As String
        Dim sValue As String
        If Not dr.IsNull(sField) Then
            If Len(dr(sField)) = 0 Then
                sValue = ""
            Else
                ' Each Chr(182) becomes "<BR>", so "a" & Chr(182) & "b" gives "a<BR>b". Null and
                ' empty fields give an empty string.
                sValue = Replace(CStr(dr(sField)), Chr(182), "<BR>")
            End If
        Else
            sValue = ""
        End If
        Return sValue
    End Function

    Public Function GetDateValue(ByVal dr As DataRow, ByVal sField As String) As String
        Dim sValue As String
        If Not dr.IsNull(sField) Then
            ' Content that is not a date gives an empty string instead of an error. Dates use the
            ' current culture's short date pattern.
            If Not IsDate(dr(sField)) Then
                sValue = ""
            Else
                sValue = FormatDateTime(CDate(dr(sField)), DateFormat.ShortDate)
            End If
        Else
            sValue = ""
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Module-wide, so every class in the assembly reads the one title last written by a CService
    ''' constructor.
    ''' </summary>
    Public Property AppTitle() As String
        Get
            Return msAppTitle
        End Get
        Set(ByVal sTitle As String)
            msAppTitle = sTitle
        End Set
    End Property
    Private msAppTitle As String
End Module
