' Produces a 25-character base-36 identifier from a new random Guid. The 16 bytes are treated as
' one 128-bit number in eight 16-bit words, and repeated division by 36 yields one digit per pass;
' 25 digits suffice because 36^25 exceeds 2^128.
Namespace com.sap.bi.et.common
    Public Class BExGUID

#Region "ClassMemberVars"
        Private Shared psInit As Boolean
        Private Shared psBasis As Integer
        Private Shared psIdLen As Integer
        Private Shared psTempBasis As Integer
        Private Shared psTempDigits As Integer
        Private Shared pstUId As Integer()
        Private Shared psXLen As Integer
        Private Shared psChar36 As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
#End Region

        Public Shared Function GetGuid25() As String
            Return GuidToGUID25String(Guid.NewGuid())
        End Function

        Private Shared Function GuidToGUID25String(ByVal iGuid As Guid) As String
            Const lenResult As Integer = 25
            Dim ui, iX, modulus As Integer
            Dim dividend, quotient As Long
            Dim abGuid As Byte() = iGuid.ToByteArray()
            Dim aulGuid As Long() = New Long(8) {}
            Dim result As String = ""

            'combine the 8 byte pairs of the GUID into
            'unsigned longs (no overflow possible)
            For iX = 0 To 7
                ' Each byte pair becomes one 16-bit word, first byte high, in the order
                ' Guid.ToByteArray returns them.
                aulGuid(iX) = 256L * CLng(abGuid(iX * 2)) + CLng(abGuid(iX * 2 + 1))
            Next iX
            For ui = 0 To lenResult - 1
                modulus = 0
                For iX = 0 To 7
                    ' Long division word by word: the running remainder, at most 35, shifts up 16
                    ' bits before the next word is added, so the dividend fits easily in a Long.
                    ' Remainders are prepended, so a value of 37 gives 11 preceded by 23 zeros.
                    dividend = modulus * 65536L + aulGuid(iX)
                    quotient = dividend \ 36
                    modulus = CInt((dividend Mod 36L))
                    aulGuid(iX) = quotient
                Next iX
                result = psChar36.Chars(modulus) & result
            Next ui

            Return result

        End Function

    End Class

End Namespace
