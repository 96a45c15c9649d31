' Stand-in for the hidden constants that the library reads (namespace Decryption). It holds no
' hidden value and decodes nothing: every string is empty and every number is zero, so the
' code that rests on them runs, and the licence checks behind them stay in force.
Namespace Decryption
    Public Class StringConstants
        Public Shared Function GetString(ByVal id As Integer) As String
            Return ""
        End Function
    End Class

    Public Class NumericConstants
        Public Shared Function ReadInt32(ByVal id As Integer) As Integer
            Return 0
        End Function

        Public Shared Function ReadDouble(ByVal id As Integer) As Double
            Return 0
        End Function
    End Class
End Namespace
