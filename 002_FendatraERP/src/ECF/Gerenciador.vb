' Maps a printer model code to a new IImpressora object built with the given logging, line-by-line
' printing and application name settings. Codes with no model throw rather than return Nothing.
Option Strict On
Option Explicit On

Namespace ECF
    Friend Class Gerenciador

        ''' <summary>
        ''' tipo is compared as exact text, so "02" or " 2" do not match "2" and throw.
        ''' </summary>
        Function NovaImpressora(ByVal tipo As String, ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String) As IImpressora
            Select Case tipo

                ' Code "1" is still recognised, but it throws with its own message about the
                ' discontinued model rather than the generic one.
                Case "1" : Throw New NotImplementedException("O modelo de ECF 'DataRegis' foi descontinuado!")

                Case "2" : Return New Impressoras.Bematech(blnGravaLog, impressaoPorLinha, nomeAplicativo)
                Case "3" : Return New Impressoras.Daruma(blnGravaLog, impressaoPorLinha, nomeAplicativo)
                ' Urano_1EF and Elgin take no application name, so nomeAplicativo is ignored for
                ' codes "4" and "6".
                Case "4" : Return New Impressoras.Urano_1EF(blnGravaLog, impressaoPorLinha)
                Case "5" : Return New Impressoras.Urano_Logger_II(blnGravaLog, impressaoPorLinha, nomeAplicativo)
                Case "6" : Return New Impressoras.Elgin(blnGravaLog, impressaoPorLinha)
                Case "7" : Return New Impressoras.Epson_TM_T81F(blnGravaLog, impressaoPorLinha, nomeAplicativo)
                Case "8" : Return New Impressoras.Sweda_ST120(blnGravaLog, impressaoPorLinha, nomeAplicativo)
                Case "10" : Return New Impressoras.DarumaMfd(blnGravaLog, impressaoPorLinha, nomeAplicativo)

                ' Code "9" has no case here, so it reaches this branch like any other unlisted
                ' value.
                Case Else : Throw New NotImplementedException("O modelo de ECF escolhido não está implementado!")

            End Select
        End Function

    End Class
End Namespace
