Imports System.Text.RegularExpressions

Namespace ECF
    ''' <summary>
    ''' Base das impressoras fiscais que imprimem texto livre no relatório gerencial. Cada driver
    ''' imprime uma linha de texto (ImprimirTexto) e um código de barras (ImprimirCodigoBarras)
    ''' com a sua DLL e devolve o código cru do fabricante.
    ''' </summary>
    Friend MustInherit Class ImpressoraFiscal

        Private Shared ReadOnly _verificadorRegex As New Regex("<cb>(?<codigo>[^<]*)</cb>", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Marca, no texto do relatório, um código de barras: &lt;cb&gt;codigo&lt;/cb&gt; é
        ''' impresso por ImprimirCodigoBarras(codigo), numa linha própria.
        ''' </summary>
        Protected ReadOnly Property VerificadorRegex As Regex
            Get
                Return _verificadorRegex
            End Get
        End Property

        Protected MustOverride Function ImprimirTexto(ByVal texto As String) As Integer

        Protected MustOverride Function ImprimirCodigoBarras(ByVal codigo As String) As Integer

        ''' <summary>
        ''' Imprime o texto no relatório gerencial aberto: os trechos marcados por VerificadorRegex
        ''' como código de barras, o restante como texto. Devolve o código cru da DLL do último
        ''' trecho impresso; cada driver o interpreta pela convenção do seu fabricante.
        ''' </summary>
        Protected Function ImprimirNoRelatorioGerencial(ByVal texto As String) As Integer
            Dim retorno As Integer = 0
            If texto Is Nothing Then texto = String.Empty
            For Each trecho As String In FuncoesAuxiliares.QuebrarTextoEcf(texto, Math.Max(texto.Length, 1), VerificadorRegex)
                Dim codigo As Match = VerificadorRegex.Match(trecho)
                If codigo.Success AndAlso codigo.Value = trecho Then
                    retorno = ImprimirCodigoBarras(codigo.Groups("codigo").Value)
                ElseIf trecho <> String.Empty OrElse texto = String.Empty Then
                    retorno = ImprimirTexto(trecho)
                End If
            Next
            Return retorno
        End Function

        ''' <summary>
        ''' Nome do relatório gerencial do PAF-ECF para o TipoRelatorio aceito pela fachada
        ''' (ImpressorasFiscais.RelatorioGerencial); "" para o relatório padrão.
        ''' </summary>
        Friend Shared Function NomeRelatorioGerencial(ByVal TipoRelatorio As String) As String
            Select Case TipoRelatorio
                Case "identificacao_paf" : Return "IDENT PAF-ECF"
                Case "parametro_configuracao" : Return "PARAM CONFIG"
                Case "impressao_dav" : Return "IMPRESSAO DAV"
                Case "comprovante_doacao" : Return "DOAÇÃO"
                Case Else : Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Linhas do texto a imprimir: CR é descartado e cada LF separa uma linha.
        ''' </summary>
        Friend Shared Function LinhasDoTexto(ByVal Texto As String) As String()
            If Texto Is Nothing Then Texto = String.Empty
            Return Split(Texto.Replace(vbCr, ""), vbLf)
        End Function

    End Class
End Namespace
