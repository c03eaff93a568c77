Imports System.Runtime.InteropServices
Imports System.Text

#Region "Sweda"
Namespace ENF.Impressoras
    ''' <summary>
    ''' Drives the printer through SI300.DLL, and this class closes no port. Only text printing and
    ''' Fendatra_IniciaComunicacao go through Fendatra_TrataRetorno. The other methods return the
    ''' DLL value as is.
    ''' </summary>
    Friend Class Sweda
        Implements IImpressora


        '##########################
        'Funções Importadas
        '##########################

#Region "Importação"


        Private Const SUCESSO As Integer = 0
        Private Const FRACASSO As Integer = 1

        '#AUXILIARES#
        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_eBuscarPortaVelocidade() As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_rConsultaStatusImpressora(ByVal indice As String, ByVal retorno As String, ByRef ret As String) As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_rStatusGuilhotina() As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_rStatusDocumento() As Integer
        End Function

        '#BÁSICO#

        'retorno SUCESSO (0)
        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_fecharPorta() As Integer
        End Function

        'retorno SUCESSO (0)
        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_regEnterFinal(ByVal valor As String) As Integer
        End Function

        'retorno SUCESSO (0)
        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_regTabulacao(ByVal tab As String) As Integer
        End Function

        'retorno SUCESSO (0)
        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_regPortaComunicacao(ByVal porta As StringBuilder) As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_regCodePageAutomatico(ByVal value As String) As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_regModoGaveta(ByVal status As String) As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_iAcionarGaveta() As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_iImprimirTexto(ByVal texto As String, ByVal tamanho As Integer) As Integer
        End Function

        <DllImport("SI300.DLL")> _
        Public Shared Function SI300_iImprimirImagem(ByVal arq As String) As Integer

        End Function

#End Region


        Private _gravaLog As Boolean
        Private _mensagens As ArrayList

        Private Property gravaLogI As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) Then _gravaLog = False
                Return _gravaLog
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property

        Private Property Mensagens As ArrayList
            Get
                If IsNothing(_mensagens) Then _mensagens = New ArrayList
                Return _mensagens
            End Get
            Set(ByVal value As ArrayList)
                _mensagens = value
            End Set
        End Property

        ''' <summary>
        ''' Construtor da classe
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal blnGravaLog As Boolean)

            'procura as portas automaticamente para poder buscar posteriormente 
            SI300_eBuscarPortaVelocidade()

            ' Set after the port search, which does no logging. There is no Try here, so an
            ' exception from SI300_eBuscarPortaVelocidade, such as a missing SI300.DLL, propagates
            ' to the caller.
            Me._gravaLog = blnGravaLog


        End Sub

        ''' <summary>
        ''' Retorna de 3 estados 0=OK,1=ERRO,2=AVISO
        ''' </summary>
        ''' <param name="fRetorno"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno


            ' Only 1 maps to SUCESSO (0). Every other value, including 0, maps to FRACASSO (1).
            If fRetorno = FRACASSO Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If

        End Function
        ''' <summary>
        ''' Verifica se a DLL da sweda existe na pasta \windows\system
        ''' </summary>
        ''' <returns>0=Ok,1=CATASTROFICO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias

            ' Only SystemDirectory is checked. A copy elsewhere on the DLL search path is not seen
            ' here.
            If System.IO.File.Exists(Environment.SystemDirectory() & "\SI300.DLL") Then

                Return SUCESSO
            Else

                Return FRACASSO
            End If
        End Function
        ''' <summary>
        ''' Inicia a comunicação com impressora
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao

            'define a porta de comunicação 
            'não setamos a velociade, pq o default é 115200
            Dim sb As New StringBuilder(porta)

            ' The return value is ignored. The result comes only from the status check below.
            SI300_regPortaComunicacao(sb)

            ' Fendatra_VerificaImpressoraLigada returns 1 when the status reply is 0, and 1 then
            ' maps to 0. So a reply of 0 gives 0 (OK), and any other number gives 1.
            Return Fendatra_TrataRetorno(Fendatra_VerificaImpressoraLigada)

        End Function
        ''' <summary>
        ''' Finaliza a comunicação com a impressora
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao

            Return 0  'Retorno sempre 0

        End Function
        ''' <summary>
        ''' Verifica se a impressora está ligada
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada

            Dim retornoComando As Integer
            Dim retornoPaper As String
            Dim rPaper As String = ""

            retornoPaper = ""
            ' The index 1 is passed as the text "1". The reply is read from retornoPaper, and the
            ' function's own return value is overwritten below.
            retornoComando = SI300_rConsultaStatusImpressora(1, rPaper, retornoPaper)

            ' A reply that is not a number throws InvalidCastException, which is caught neither
            ' here nor in Fendatra_IniciaComunicacao.
            If (CType(retornoPaper, Double) = 0) Then
                retornoComando = 1
            Else
                retornoComando = 0
            End If

            Return retornoComando


        End Function
        ''' <summary>
        ''' Imprime o texto desejado. 
        ''' </summary>
        ''' <param name="Texto">Texto a ser impresso</param>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_ImprimeTexto(ByVal Texto As String) As Integer Implements IImpressora.Fendatra_ImprimeTexto
            Try

                Dim retorno_ As Integer

                ' <br/> becomes the <l></l> tag. Unlike the other printers, the tags are left as
                ' tags for the DLL and are not turned into escape sequences.
                Texto = Texto.Replace("<br/>", "<l></l>").Replace("<b>", "<b>").Replace("</b>", "</b>")
                Texto = Texto.Replace("<div>", "").Replace("</div>", "").Replace("<table>", "").Replace("</table>", "").Replace("<thead>", "").Replace("</thead>", "").Replace("<tr>", "").Replace("</tr>", "").Replace("<td>", "").Replace("</td>", "").Replace("<tbody>", "").Replace("</tbody>", "")
                Dim linhas As List(Of String) = FuncoesAuxiliares.QuebrarTextoNaoFiscal(Texto, 48, FuncoesAuxiliares.ImpressoraNaoFiscalUtilizada.Sweda)

                'para cada linha
                For Each linha As String In linhas
                    'imprime cada linha separadamente
                    If (linha.ToUpper.Contains("FORMA DE PAGAMENTO")) Then
                        ' Added before the <c> wrap below, so the bold tags end up inside it.
                        linha = "<b>" & linha & "</b>"
                    End If
                    If (linha.ToUpper.Contains("COMPROVANTE NÃO-FISCAL")) Then
                        ' <e> is removed only on this line. On other lines it reaches the DLL
                        ' unchanged.
                        linha = linha.Replace("<e>", "").Replace("</e>", "")
                        linha = "<da><tb>" & linha & "</tb></da>"
                    End If
                    ' Every line ends with <l></l>, including the wrapped ones. For example "Forma
                    ' de pagamento" becomes "<c><b>Forma de pagamento</b></c><l></l>".
                    linha = String.Concat("<c>", linha, "</c><l></l>")
                    FuncoesAuxiliares.gravaLog("SI300_iImprimirTexto", "[" & linha & "]", "-", "Entrando na função.", gravaLogI, LogType.Information)
                    retorno_ = SI300_iImprimirTexto(linha, 0)
                    FuncoesAuxiliares.gravaLog("SI300_iImprimirTexto", "[" & linha & "]", retorno_.ToString, "Saindo da função.", gravaLogI, LogType.Information)
                    ' Stops at the first line whose result is not 1. With no lines, retorno_ stays
                    ' 0 and the method returns 1.
                    If retorno_ <> 1 Then
                        Exit For
                    End If
                Next


                Dim retorno As Integer = Fendatra_TrataRetorno(retorno_)


                Return retorno

            Catch ex As Exception

                FuncoesAuxiliares.gravaLog("SI300_iImprimirTexto", "[" & Texto & "]", ex.Message, "-", gravaLogI, LogType.Exception)
                Return FRACASSO

            End Try

        End Function
        ''' <summary>
        ''' Imprime QR Code
        ''' </summary>
        ''' <param name="Valor">Código a ser impresso</param>
        ''' <param name="Tamanho">Tamanho para Daruma: valores entre 3 e 7. Tamanho para Bematech, Sweda e Epson: valores entre 1 e 6</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Fendatra_ImprimeQrCode(ByVal Valor As String, ByVal Tamanho As String) As Integer Implements IImpressora.Fendatra_ImprimeQrCode
            Try

                Dim t As Integer

                ' Only checked to be an integer. No range is enforced, and t is passed as the size
                ' argument.
                If Integer.TryParse(Tamanho, t) Then

                Else
                    Throw New Exception("Tamanho precisa ser um número inteiro")
                End If

                Dim retorno As Integer
                FuncoesAuxiliares.gravaLog("SI300_iImprimirTexto", "[" & Valor & "], [" & Tamanho & "]", "-", "Entrando na função.", gravaLogI, LogType.Information)
                ' The DLL value is mapped by Fendatra_TrataRetorno.
                retorno = SI300_iImprimirTexto("<qrcode>" & Valor & "</qrcode>", t)
                FuncoesAuxiliares.gravaLog("SI300_iImprimirTexto", "[" & Valor & "], [" & Tamanho & "]", retorno.ToString, "Saindo da função.", gravaLogI, LogType.Information)

                Return Fendatra_TrataRetorno(retorno)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("SI300_iImprimirTexto", "[" & Valor & "], [" & Tamanho & "]", ex.Message, "-", gravaLogI, LogType.Exception)
                Return FRACASSO
            End Try


        End Function
        ''' <summary>
        ''' Aciona a guilhotina da impressora
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Fendatra_AcionaGuilhotina() As Integer Implements IImpressora.Fendatra_AcionaGuilhotina

            Try

                Dim retornoComando As Integer

                retornoComando = SI300_iImprimirTexto("<gui></gui>", 0)
                Return Fendatra_TrataRetorno(retornoComando)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AcionaGuilhotina", "-", "-", ex.Message, gravaLogI, LogType.Exception)
                Return FRACASSO
            End Try


        End Function

        ''' <summary>
        ''' Aciona a gaveta de dinheiro.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta

            Try

                ' Not logged on success.
                Dim retornoFuncao As Integer = SI300_iAcionarGaveta

                Return Fendatra_TrataRetorno(retornoFuncao)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", ex.Message, gravaLogI, LogType.Exception)
                Return FRACASSO
            End Try


        End Function
    End Class
End Namespace
#End Region
