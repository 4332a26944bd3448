' Stand-in for the DocuPro.LegalUtil library: only the members MelbeLix calls. It turns an
' unplatted tract list into the compare value of a legal, one bit for each quarter-quarter of the
' section that the list names.

Namespace DocuPro.LegalUtil

    ''' <summary>How finely a tract list is resolved. Tims resolves to quarter-quarters.</summary>
    Public Enum ResolutionModes
        Tims
    End Enum

    ''' <summary>Legal helpers; MelbeLix only constructs it.</summary>
    Public Class Util
    End Class

    ''' <summary>The ground a tract list covers, one bit for each of the 16 quarter-quarters.</summary>
    Public Class LegalPattern

        Private mBits As Long

        Public Sub New(ByVal lngBits As Long)
            mBits = lngBits
        End Sub

        Public Function ToInt64() As Long
            Return mBits
        End Function

    End Class

    ''' <summary>Builds the pattern of a tract list such as "NW4NE4, SE4SW4".</summary>
    Public Class PatternProvider

        Private Shared ReadOnly mQuarters() As String = {"NE", "NW", "SW", "SE"}

        Private mMode As ResolutionModes

        Public Sub New(ByVal mode As ResolutionModes)
            mMode = mode
        End Sub

        ''' <summary>
        ''' A quarter-quarter such as NW4NE4 sets its own bit; a whole quarter such as NE4 sets
        ''' its four. Anything else in the list adds nothing.
        ''' </summary>
        Public Function GetPattern(ByVal strTracts As String) As LegalPattern
            Dim lngBits As Long = 0
            For Each strPart As String In (strTracts & String.Empty).ToUpperInvariant().Split(","c)
                Dim strTract As String = strPart.Replace(" ", String.Empty)
                If strTract.Length = 6 AndAlso strTract(2) = "4"c AndAlso strTract(5) = "4"c Then
                    Dim intSmall As Integer = Array.IndexOf(mQuarters, strTract.Substring(0, 2))
                    Dim intQuarter As Integer = Array.IndexOf(mQuarters, strTract.Substring(3, 2))
                    If intSmall >= 0 AndAlso intQuarter >= 0 Then
                        lngBits = lngBits Or (1L << (intQuarter * 4 + intSmall))
                    End If
                ElseIf strTract.Length = 3 AndAlso strTract(2) = "4"c Then
                    Dim intQuarter As Integer = Array.IndexOf(mQuarters, strTract.Substring(0, 2))
                    If intQuarter >= 0 Then
                        lngBits = lngBits Or (15L << (intQuarter * 4))
                    End If
                End If
            Next
            Return New LegalPattern(lngBits)
        End Function

    End Class

End Namespace
