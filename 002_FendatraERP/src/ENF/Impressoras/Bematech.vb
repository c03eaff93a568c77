' Wraps the native entry points of MP2032.DLL behind the IImpressora methods, so callers get 0 for
' success and 1 for failure instead of the DLL's own codes. The constructor stores the log flag,
' then sets the model and a 9600 serial rate. Fendatra_IniciaComunicacao sets the rate again and
' calls IniciaPorta with the given port name. After that, text, QR codes, the cutter and the
' drawer command can be sent, and Fendatra_FinalizaComunicacao calls FechaPorta. Each method hands
' gravaLogI to FuncoesAuxiliares.gravaLog, so the flag set at construction governs every log call.
Imports System.Runtime.InteropServices

Namespace ENF.Impressoras
#Region ""
    ''' <summary>
    ''' Drives the printer through MP2032.DLL. The native calls report success as 1. Only the
    ''' methods that go through Fendatra_TrataRetorno turn that into 0.
    ''' </summary>
    Friend Class Bematech
        Implements IImpressora

        '#################################
        'Funções Configuração Bematech
        '#################################

#Region "Funções Configuração Bematech"

        ''' <summary>
        ''' Only the constructor calls this, passing the caller's idModelo unchanged, and it logs
        ''' only when the result is 1.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="ConfiguraModeloImpressora")> _
        Private Shared Function ConfiguraModeloImpressora(ByVal Valor As Integer) As Integer

        End Function

        ''' <summary>
        ''' Declared as a Sub, so no result comes back. The constructor and
        ''' Fendatra_IniciaComunicacao both call it with 9600 and cannot tell whether it took
        ''' effect.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="ConfiguraTaxaSerial")> _
        Private Shared Sub ConfiguraTaxaSerial(ByVal Taxa As Integer)

        End Sub

#End Region

        '#################################
        'Funções de cominucação
        '#################################

#Region "Funções de comunicação Bematech"

        ''' <summary>
        ''' VBByRefStr marshals the VB string as an ANSI buffer passed by reference, so the native
        ''' side receives a writable copy that is copied back afterwards.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="IniciaPorta")> _
        Private Shared Function IniciaPorta(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Porta As String) As Integer

        End Function

        ''' <summary>
        ''' Fendatra_ImprimeTexto calls this once per wrapped line and once more with
        ''' Environment.NewLine after each line that was accepted.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="BematechTX")> _
        Private Shared Function BematechTX(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Texto As String) As Integer

        End Function

        ''' <summary>
        ''' Takes no arguments. Its integer goes straight back to the caller of
        ''' Fendatra_VerificaImpressoraLigada after being logged.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="Le_Status")> _
        Private Shared Function Le_Status() As Integer

        End Function

        ''' <summary>
        ''' Fendatra_ImprimeQrCode fills every argument except VersaoCodigo and Codigo with fixed
        ''' values. The caller's Tamanho ends up as VersaoCodigo.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="ImprimeCodigoQRCODE")> _
        Private Shared Function ImprimeCodigoQRCODE(ByVal NivelRest As Integer, _
                                                    ByVal TamanhoModulo As Integer, _
                                                    ByVal Tipo As Integer, _
                                                    ByVal VersaoCodigo As Integer, _
                                                    ByVal FormatoCodigo As Integer, _
                                                    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Codigo As String) As Integer

        End Function

        ''' <summary>
        ''' Only Fendatra_FinalizaComunicacao calls this.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="FechaPorta")> _
        Private Shared Function FechaPorta() As Integer

        End Function

#End Region

        ''#################################
        ''Funções de impressão
        ''#################################

#Region "Funções de impressão"

        ''' <summary>
        ''' Fendatra_AcionaGuilhotina always passes 1 here.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="AcionaGuilhotina")> _
        Private Shared Function AcionaGuilhotina(ByVal Tipo As Integer) As Integer

        End Function

        ''' <summary>
        ''' The length is passed separately from the string. Fendatra_AbreGaveta passes Len of its
        ''' command, which is 3 for its three-character sequence.
        ''' </summary>
        <DllImport("MP2032.DLL", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True, EntryPoint:="ComandoTX")> _
        Private Shared Function ComandoTX(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Comando As String, _
                                          ByVal Tamanho As Integer) As Integer

        End Function

#End Region

        ''' <summary>
        ''' Set once in the constructor and read through gravaLogI for each log call in the class.
        ''' </summary>
        Private _gravaLog As Boolean
        Private _mensagens As ArrayList

        ''' <summary>
        ''' Although Private, this still implements IImpressora.gravaLogI, so code holding an
        ''' IImpressora reference can read and set it.
        ''' </summary>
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
        Public Sub New(ByVal blnGravaLog As Boolean, _
                       ByVal idModelo As Integer)

            'impressora não fiscal
            'modelo MP-20 TH
            'MP-2000 CI
            'MP-2000 TH
            Try
                ' Assigned before any DLL call so that the log calls below already see the
                ' caller's flag through gravaLogI.
                _gravaLog = blnGravaLog


                ' A result other than 1 is neither logged nor treated as an error, and
                ' construction goes on to set the serial rate.
                Dim Retorno As Integer = ConfiguraModeloImpressora(idModelo)
                If Retorno = 1 Then
                    FuncoesAuxiliares.gravaLog("New", "-", "-", "Configurou Impressora Não Fiscal para o modelo MP-20 TH, MP-2000 CI ou MP-2000 TH", gravaLogI, LogType.Information)
                End If
                'SET TAXA EM 9600
                ConfiguraTaxaSerial(9600)
                FuncoesAuxiliares.gravaLog("New", "-", "-", "Configurou taxa serial da impressora para 9600", gravaLogI, LogType.Information)

            Catch ex As Exception

                ' Any exception from the DLL calls, such as DllNotFoundException when MP2032.DLL
                ' cannot be loaded, is logged and swallowed here. The object is still created.
                FuncoesAuxiliares.gravaLog("New", "-", "-", ex.Message, blnGravaLog, LogType.Exception)

            End Try

        End Sub

        ''' <summary>
        ''' Retorna de 3 estados 0=OK,1=ERRO,2=AVISO
        ''' </summary>
        ''' <param name="fRetorno"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno


            ' Worked values: 1 gives 0, while 0, -1 or any other number gives 1, so this mapping
            ' never produces 2.
            If fRetorno = 1 Then
                Return 0
            Else
                Return 1
            End If


        End Function
        ''' <summary>
        ''' Verifica se a DLL da bematech existe na pasta \windows\system
        ''' </summary>
        ''' <returns>0=Ok,1=CATASTROFICO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias

            ' Checks only that the file exists at this one path. It does not load the DLL, and it
            ' ignores any other location the loader might search.
            If System.IO.File.Exists(Environment.SystemDirectory & "\MP2032.dll") Then

                Return 0
            Else

                Return 1
            End If
        End Function
        ''' <summary>
        ''' Inicia a comunicação com impressora
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao

            ' The rate is set again on every start, not only in the constructor, before the port
            ' is opened.
            ConfiguraTaxaSerial(9600)
            Dim retorno As Integer = IniciaPorta(porta)
            Return Fendatra_TrataRetorno(retorno)

        End Function
        ''' <summary>
        ''' Finaliza a comunicação com a impressora
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao

            Dim retorno As Integer = FechaPorta()
            Return Fendatra_TrataRetorno(retorno)

        End Function
        ''' <summary>
        ''' Verifica se a impressora está ligada
        ''' </summary>
        ''' <returns>0=OK,1=ERRO,2=AVISO</returns>
        ''' <remarks></remarks>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada

            ' The status is logged in the result column of the log entry before being returned.
            Dim Status As Integer = Le_Status()
            FuncoesAuxiliares.gravaLog("Le_Status", "-", Status.ToString, "-", gravaLogI, LogType.Information)
            ' The raw status from Le_Status is returned without Fendatra_TrataRetorno.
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

                Dim retorno_ As Integer

                ' Markup tags become ESC sequences; for example, "<b>Total</b>" becomes ESC "E"
                ' Total ESC "F". Each "<br/>" becomes a real line break before the text reaches
                ' QuebrarTextoNaoFiscal.
                Texto = Texto.Replace("<br/>", Environment.NewLine).Replace("<b>", Convert.ToChar(27) & "E").Replace("</b>", Convert.ToChar(27) & "F").Replace("<e>", Convert.ToChar(27) & "W" & "1").Replace("</e>", Convert.ToChar(27) & "W" & "0").Replace("<i>", Convert.ToChar(27) & "4").Replace("</i>", Convert.ToChar(27) & "5")

                ' Layout tags are dropped with nothing in their place, so
                ' "<tr><td>A</td><td>B</td></tr>" becomes "AB".
                Texto = Texto.Replace("<div>", "").Replace("</div>", "").Replace("<table>", "").Replace("</table>", "").Replace("<thead>", "").Replace("</thead>", "").Replace("<tr>", "").Replace("</tr>", "").Replace("<td>", "").Replace("</td>", "").Replace("<tbody>", "").Replace("</tbody>", "")

                ' Splitting into lines of at most the 48 given here is left to FuncoesAuxiliares.
                ' This method only sends what comes back.
                Dim linhas As List(Of String) = FuncoesAuxiliares.QuebrarTextoNaoFiscal(Texto, 48, FuncoesAuxiliares.ImpressoraNaoFiscalUtilizada.Bematech)

                'imprime cada linha separadamente
                For Each linha As String In linhas

                    ' The match ignores case because of ToUpper, and the whole line is wrapped in
                    ' the same bold ESC pair used for "<b>".
                    If linha.ToUpper.Contains("FORMA DE PAGAMENTO") Then
                        linha = String.Concat(Convert.ToChar(27) & "E", linha, Convert.ToChar(27) & "F")
                    End If

                    retorno_ = BematechTX(linha)

                    ' The newline is sent only if the line was sent. retorno_ holds the last result,
                    ' and that is the value logged and checked below.
                    If retorno_ = 1 Then retorno_ = BematechTX(Environment.NewLine)

                    FuncoesAuxiliares.gravaLog("BematechTX", "[" & linha & "]", retorno_.ToString, "-", gravaLogI, LogType.Information)

                    ' Stops at the first line whose send or newline did not return 1, so later
                    ' lines are never sent.
                    If retorno_ <> 1 Then
                        Exit For
                    End If

                Next

                ' If QuebrarTextoNaoFiscal returns no lines, retorno_ keeps its default of 0,
                ' which maps to 1 (ERRO).
                Dim retorno As Integer = Fendatra_TrataRetorno(retorno_)


                Return retorno

            Catch ex As Exception

                ' The exception is logged and not rethrown, and the function returns 1 (ERRO).
                FuncoesAuxiliares.gravaLog("BematechTX", "[" & Texto & "]", "-", ex.Message, gravaLogI, LogType.Exception)
                Return 1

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

                ' Convert.ToInt32 throws on text that is not a number or that is too large, and
                ' the Catch turns this into 1. A Nothing Tamanho gives 0. No range check is
                ' applied to the value.
                Dim t As Integer = Convert.ToInt32(Tamanho)

                Dim retorno As Integer
                FuncoesAuxiliares.gravaLog("ImprimeCodigoQRCODE", "[" & Valor & "]", "-", "Entrando na função", gravaLogI, LogType.Information)
                ' The size from the caller is the fourth argument, and Valor is passed by
                ' reference as an ANSI buffer.
                retorno = ImprimeCodigoQRCODE(2, 7, 0, t, 2, Valor)
                FuncoesAuxiliares.gravaLog("ImprimeCodigoQRCODE", "[" & Valor & "]", retorno.ToString, "Saindo da função", gravaLogI, LogType.Information)

                Return Fendatra_TrataRetorno(retorno)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("ImprimeCodigoQRCode", "[" & Valor & "]", "-", ex.Message, gravaLogI, LogType.Exception)
                Return 1
            End Try


        End Function
        ''' <summary>
        ''' Aciona a guilhotina da impressora
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Fendatra_AcionaGuilhotina() As Integer Implements IImpressora.Fendatra_AcionaGuilhotina

            ' An exception here, for example when the DLL cannot be loaded, is logged and reported
            ' as 1.
            Try

                Dim retornoComando As Integer

                ' The DLL value is mapped by Fendatra_TrataRetorno.
                retornoComando = AcionaGuilhotina(1)

                Return Fendatra_TrataRetorno(retornoComando)


            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AcionaGuilhotina", "-", "-", ex.Message, gravaLogI, LogType.Exception)
                Return 1
            End Try


        End Function
        ''' <summary>
        ''' Aciona a gaveta de dinheiro.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            Try
                Dim retornoFuncao As Integer
                ' The command is built from raw character codes and sent as is through ComandoTX
                ' rather than BematechTX.
                Dim bComando As String = Chr(27) & "v" & Chr(&H8C)
                retornoFuncao = ComandoTX(bComando, Len(bComando))
                ' The raw DLL value is logged before it is mapped, so the log shows 1 for success
                ' while the method returns 0.
                FuncoesAuxiliares.gravaLog("Retorno AbreGaveta()", "[" & retornoFuncao & "]", retornoFuncao.ToString, "-", gravaLogI, LogType.Information)

                Return Fendatra_TrataRetorno(retornoFuncao)

            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", ex.Message, gravaLogI, LogType.Exception)
                Return 1
            End Try
        End Function
    End Class
#End Region
End Namespace
