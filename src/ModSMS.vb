''' <summary>
''' Holds the exact gateway answer that marks a passed credential check.
''' </summary>
Module ModSMS
    Public Const SUCCESS As String = "OK"

End Module
