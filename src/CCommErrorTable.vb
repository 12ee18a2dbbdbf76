' Turns an integer communication error code into a string key by adding a code-specific suffix to
' the fixed "CommError" prefix.
Option Strict On
Option Explicit On

Imports MIDETRA.DTM.Model.Data
Imports MIDETRA.GlobalTracing

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommErrorTable

    ''' <summary>
    ''' Codes without a case, such as 0, 11 to 14, 16 to 99 or anything above 102, leave the bare
    ''' prefix and return just "CommError".
    ''' </summary>
    Public Shared Function GetCommErrorKey(ByVal aCommErr As Integer) As String
        Dim lKey As String = "CommError"

        ' For example, 8 adds "FdtTimeout" and gives "CommErrorFdtTimeout", while 100 gives
        ' "CommErrorSpCONNECT".
        Select Case aCommErr
            Case 1
                lKey = lKey & "FdtAbort"
            Case 2
                lKey = lKey & "FdtBusy"
            Case 3
                lKey = lKey & "FdtInvalidCommunicationReference"
            Case 4
                lKey = lKey & "FdtNoConnection"
            Case 5
                lKey = lKey & "FdtNoParallelServices"
            Case 6
                lKey = lKey & "FdtNoPendingRequest"
            Case 7
                lKey = lKey & "FdtUnknownError"
            Case 8
                lKey = lKey & "FdtTimeout"
            Case 9
                lKey = lKey & "FdtDtmSpecific"
            Case 10
                lKey = lKey & "FdtNotSupportedFeature"
            Case 15
                lKey = lKey & "FdtInternal"
            Case 101
                lKey = lKey & "SpABORTED"
            Case 100
                lKey = lKey & "SpCONNECT"
            Case 102
                lKey = lKey & "SpOTHER"
        End Select

        Return lKey


    End Function


End Class
