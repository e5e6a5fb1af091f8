Option Strict On
Option Explicit On

'---------------------------------------------------------------------------
' File name: ArrayExtensions_net2.vb ( Extensions / ArrayExtensions_net2 )
'
' Description: Many times there is a requirement to test if one byte array is equal to another byte array.
'              The following methods provide the ability to do that.
'
'
' Classes: ArrayExtensions_net2
'
' Module: ArrayExtensions_net2
'
'---------------------------------------------------------------------------

Public Module ArrayExtensions_net2

    Public Function ByteArraysMatch(ByVal a As Byte(), ByVal b As Byte()) As Boolean
        Dim ReturnValue As Boolean = False

        ' If either array is Nothing the result is False, even when both are Nothing.
        If (Not a Is Nothing) And (Not b Is Nothing) Then
            ' Two empty arrays pass this check and skip the loop, so they match.
            If a.Length = b.Length Then
                ReturnValue = True

                For x As Integer = 0 To a.Length - 1
                    If Not a(x) = b(x) Then

                        ReturnValue = False

                        Exit For
                    End If
                Next
            End If
        End If

        Return ReturnValue
    End Function

End Module
