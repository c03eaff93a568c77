' Maps a printer model code to a concrete IImpressora: "1" to "3" build Bematech with 8, 5 or 7 as
' its second argument, "4" to "7" build Daruma, and "8" and "9" build Sweda, each receiving the
' logging flag.
Imports Fendatra.ERP.ENF.Impressoras

Namespace ENF
    Friend Class Gerenciador
        Public Function NovaImpressora(ByVal tipo As String, ByVal blnGravaLog As Boolean) As IImpressora
            Select Case tipo
                Case "1"
                    Return New Bematech(blnGravaLog, 8)
                Case "2"
                    Return New Bematech(blnGravaLog, 5)
                Case "3"
                    Return New Bematech(blnGravaLog, 7)
                Case "4"
                    Return New Daruma(blnGravaLog)
                Case "5"
                    Return New Daruma(blnGravaLog)
                Case "6"
                    Return New Daruma(blnGravaLog)
                Case "7"
                    Return New Daruma(blnGravaLog)
                Case "8"
                    Return New Sweda(blnGravaLog)
                Case "9"
                    Return New Sweda(blnGravaLog)
            End Select

            ' Reached for any other code, including Nothing or a padded value such as " 1", so
            ' callers must catch it.
            Throw New NotImplementedException("O modelo de impressora escolhido não está implementado!")
        End Function
    End Class
End Namespace
