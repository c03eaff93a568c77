Imports System.Runtime.InteropServices

#Region "Daruma"
Namespace ENF.Impressoras
    ''' <summary>
    ''' Drives the printer through DarumaFramework.dll. The port and speed are only stored with
    ''' regAlterarValor_Daruma, and this class opens and closes no port itself.
    ''' </summary>
    Friend Class Daruma
        Implements IImpressora


        '##########################
        'Funções Importadas DarumaFramework
        '##########################

#Region "Importação DarumaFramework"

        ''' <summary>
        ''' These are the values this class returns. A native 1 is what Fendatra_TrataRetorno turns
        ''' into SUCESSO.
        ''' </summary>
        Private Const SUCESSO As Integer = 0
        Private Const FRACASSO As Integer = 1

        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="regAlterarValor_Daruma")> _
        Private Shared Function regAlterarValor_Daruma(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszChave As String, _
                                                       <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszValor As String) As Integer

        End Function

        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="iImprimirTexto_DUAL_DarumaFramework")> _
        Private Shared Function iImprimirTexto_DUAL_DarumaFramework(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Texto As String, _
                                       ByVal Tamanho As Integer) As Integer

        End Function

        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="rStatusImpressora_DUAL_DarumaFramework")> _
        Private Shared Function rStatusImpressora_DUAL_DarumaFramework() As Integer

        End Function

        '#################################
        'Funções de cominucação
        '#################################


        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="regPortaComunicação_DUAL_DarumaFramework")> _
        Private Shared Function regPortaComunicação_DUAL_DarumaFramework(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef porta As String) As Integer

        End Function

        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="regVelocidade_DUAL_DarumaFramework")> _
        Private Shared Function regVelocidade_DUAL_DarumaFramework(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef velocidade As String) As Integer

        End Function


        '#################################
        'Funções de impressão
        '#################################

        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="regLinhasGuilhotina_DUAL_DarumaFramework")> _
        Private Shared Function regLinhasGuilhotina_DUAL_DarumaFramework(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszLinhas As String) As Integer

        End Function

        <DllImport("DarumaFramework.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="iAcionarGaveta_DUAL_DarumaFramework")> _
        Private Shared Function iAcionarGaveta_DUAL_DarumaFramework() As Integer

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

            'define o nome e o local dos arquivos
            regAlterarValor_Daruma("START\LocalArquivos", "C:\Fendatra\")
            regAlterarValor_Daruma("START\LocalArquivosRelatorios", "C:\Fendatra\")

            'ajusta a guilhotina de acordo com o número de linhas que foi avançada dps de um comando de  text para o comando de cortar papel
            'normalmente colocava 6 linhas em branco depois do texto no extrato, agora passei para colocar apenas uma.

            regLinhasGuilhotina_DUAL_DarumaFramework("1")

            ' Set after the DLL calls, which do no logging. There is no Try in this constructor,
            ' so an exception from those calls, such as a missing DarumaFramework.dll, propagates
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


            ' Only a native 1 maps to SUCESSO (0). Every other value maps to FRACASSO (1). For
            ' example status 1 gives 0, while 0 or -1 give 1.
            If fRetorno = FRACASSO Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If

        End Function

        ''' <summary>
        ''' Verifica se a DLL da daruma existe do System32
        ''' </summary>
        ''' <returns>0=Ok,1=CATASTROFICO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias

            ' Only SystemDirectory is checked. A copy elsewhere on the DLL search path is not seen
            ' here.
            If System.IO.File.Exists(Environment.SystemDirectory() & "\DarumaFramework.dll") Then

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

            'define a porta de comunicação com a impressora e a velocidade 
            regAlterarValor_Daruma("DUAL\PortaComunicacao", porta)

            ' The speed is fixed at 115200. The return values of both settings are ignored, and
            ' the result depends only on the status check below.
            regAlterarValor_Daruma("DUAL\Velocidade", "115200")

            ' Status 1 becomes 0 (OK), and any other status becomes 1.
            Return Fendatra_TrataRetorno(Fendatra_VerificaImpressoraLigada)

        End Function
        ''' <summary>
        ''' Finaliza a comunicação com a impressora
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao

            ' Always 0. No DLL call is made, since the port is only stored as a setting.
            Return 0

        End Function

        ''' <summary>
        ''' Verifica se a impressora está ligada
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada

            Dim Status As Integer = rStatusImpressora_DUAL_DarumaFramework()

            ' Raw status, not mapped here. Fendatra_IniciaComunicacao maps it.
            Return Status

        End Function
        ''' <summary>
        ''' Imprime o texto desejado. 
        ''' </summary>
        ''' <param name="Texto">Texto a ser impresso</param>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_ImprimeTexto(ByVal Texto As String) As Integer Implements IImpressora.Fendatra_ImprimeTexto

            Try

                Dim retorno, retorno_ As Integer

                ' Unlike Bematech, <e> and </e> are not replaced here and reach the DLL unchanged.
                ' Tags are replaced before the 48-column split, so the split receives the escape
                ' characters.
                Texto = Texto.Replace("<br/>", Environment.NewLine).Replace("<b>", Convert.ToChar(27) & "E").Replace("</b>", Convert.ToChar(27) & "F").Replace("<i>", Convert.ToChar(27) & "4").Replace("</i>", Convert.ToChar(27) & "5")

                Texto = Texto.Replace("<div>", "").Replace("</div>", "").Replace("<table>", "").Replace("</table>", "").Replace("<thead>", "").Replace("</thead>", "").Replace("<tr>", "").Replace("</tr>", "").Replace("<td>", "").Replace("</td>", "").Replace("<tbody>", "").Replace("</tbody>", "")

                Dim linhas As List(Of String) = FuncoesAuxiliares.QuebrarTextoNaoFiscal(Texto, 48, FuncoesAuxiliares.ImpressoraNaoFiscalUtilizada.Daruma)

                'imprime cada linha separadamente
                For Each linha As String In linhas
                    ' Matched without regard to case. The line is wrapped in the same escape pair
                    ' that <b> produces.
                    If linha.ToUpper.Contains("FORMA DE PAGAMENTO") Then
                        linha = String.Concat(Convert.ToChar(27) & "E", linha, Convert.ToChar(27) & "F")
                    End If
                    FuncoesAuxiliares.gravaLog("iImprimirTexto_DUAL_DarumaFramework", "[" & linha & "]", "-", "Entrando na função.", gravaLogI, LogType.Information)
                    ' Each line is sent on its own, and no newline is added here.
                    retorno_ = iImprimirTexto_DUAL_DarumaFramework(linha, 0)
                    FuncoesAuxiliares.gravaLog("iImprimirTexto_DUAL_DarumaFramework", "[" & linha & "]", retorno_.ToString, "Saindo da função.", gravaLogI, LogType.Information)
                    ' Stops at the first line whose result is not 1, so the lines after it are not
                    ' printed.
                    If retorno_ <> 1 Then
                        Exit For
                    End If
                Next

                ' If linhas is empty, retorno_ stays 0 and the method returns 1.
                retorno = Fendatra_TrataRetorno(retorno_)


                Return retorno

            Catch ex As Exception

                FuncoesAuxiliares.gravaLog("iImprimirTexto_DUAL_DarumaFramework", "[" & Texto & "]", ex.Message, "-", gravaLogI, LogType.Exception)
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

                ' TryParse accepts surrounding spaces. Out-of-range values are rewritten, while
                ' in-range text is passed as typed: "9" becomes "7", "2" becomes "3", and "05"
                ' stays "05".
                If Integer.TryParse(Tamanho, t) Then
                    If t > 7 Then
                        Tamanho = "7"
                    ElseIf t < 3 Then
                        Tamanho = "3"
                    End If
                Else
                    ' Caught by the Catch below, which logs it. The function then returns
                    ' FRACASSO.
                    Throw New Exception("Tamanho precisa ser um número inteiro")
                End If

                Dim retorno As Integer
                FuncoesAuxiliares.gravaLog("iImprimirTexto_DUAL_DarumaFramework", "[" & Valor & "], [" & Tamanho & "]", "-", "Entrando na função.", gravaLogI, LogType.Information)
                ' The error correction level is fixed at M. The DLL value is mapped by
                ' Fendatra_TrataRetorno.
                retorno = iImprimirTexto_DUAL_DarumaFramework("<qrcode>" & Valor & "<correcao>M</correcao><lmodulo>" & Tamanho & "</lmodulo></qrcode>", 0)
                FuncoesAuxiliares.gravaLog("iImprimirTexto_DUAL_DarumaFramework", "[" & Valor & "], {" & Tamanho & "]", retorno.ToString, "Saindo da função.", gravaLogI, LogType.Information)

                Return Fendatra_TrataRetorno(retorno)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("iImprimirTexto_DUAL_DarumaFramework", "[" & Valor & "], [" & Tamanho & "]", ex.Message, "-", gravaLogI, LogType.Exception)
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

                'avança o papel e corta
                Dim comando As String = "<sl>01<sl><confgui>T</confgui><gui></gui>"

                ' The DLL value is mapped by Fendatra_TrataRetorno, as in
                ' Fendatra_AbreGaveta.
                retornoComando = iImprimirTexto_DUAL_DarumaFramework(comando, 0)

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

                Dim retornoFuncao As Integer = iAcionarGaveta_DUAL_DarumaFramework
                FuncoesAuxiliares.gravaLog("Retorno AbreGaveta()", "[" & retornoFuncao & "]", retornoFuncao.ToString, "-", gravaLogI, LogType.Information)

                Return Fendatra_TrataRetorno(retornoFuncao)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", ex.Message, gravaLogI, LogType.Exception)
                Return FRACASSO
            End Try


        End Function
    End Class
End Namespace

#End Region
