' Picks and builds the cheque-printer object behind IImpressoraCheque, either a fixed Sotomaq on
' COM2 or one chosen by type code and port.
Namespace ImpressorasCheque
Public Class GerenciadorCheques

    Function NovaImpressora() As IImpressoraCheque
        Return New Impressoras.Sotomaq_SS_100("COM2")
    End Function

    Function NovaImpressora(ByVal tipo As String, ByVal PortaCom As String) As IImpressoraCheque
        FuncoesAuxiliares.gravaLog("GerenciadorCheques.NovaImpressora", tipo, "", "-", True, LogType.Information)
        ' Empty counts as "1"; any other code reaches the exception.
        If tipo = "1" Or tipo = "" Then
            Return New Impressoras.Sotomaq_SS_100(PortaCom)
        ElseIf tipo = "2" Then
            Return New Impressoras.BematechDP20(PortaCom)
        End If
        Throw New NotImplementedException("O modelo de impressora de cheque escolhido não está implementado!")
    End Function

End Class
End Namespace
