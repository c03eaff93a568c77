' Wraps the native fiscal-printer functions of DarumaFrameWork.dll in instance methods that turn
' each integer return code into a Boolean. Most public methods take the same path: call the
' matching Shared declaration in the private DarumaFramework class, log the method, raw code and
' arguments through FuncoesAuxiliares.gravaLog, and then pass the code to TrataRetorno.
' TrataRetorno asks the library for the error and warning of its last command, so it has to run
' right after the wrapped call. It also rewrites the shared PoucoPapel and SemPapel flags. The two
' printing overrides, the length-based rRetornarInformacao overload and
' eRetornarImpressoraHorarioVerao skip TrataRetorno, so they leave those flags as they were.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace ECF.Impressoras.Proxy

    ''' <summary>
    ''' Overrides ImprimirTexto and ImprimirCodigoBarras from ImpressoraFiscal with direct native
    ''' calls that return the raw code. The remaining members each wrap one library function.
    ''' </summary>
    Friend Class DarumaProxy : Inherits ImpressoraFiscal
        ''' <summary>
        ''' Set once by the constructor and passed as the enable flag to gravaLog in TrataRetorno
        ''' and in the wrappers. The two download wrappers pass True for their own entry instead.
        ''' </summary>
        Private _gravaLog As Boolean
        ''' <summary>
        ''' Rewritten by every TrataRetorno call, so it describes only the most recent checked
        ''' command. It is True only when that command's warning code was exactly 1.
        ''' </summary>
        Public Property PoucoPapel As Boolean = False
        ''' <summary>
        ''' Rewritten by every TrataRetorno call. It is True only when the last command's error code
        ''' was 72, and a later command with any other error code sets it back to False.
        ''' </summary>
        Public Property SemPapel As Boolean = False

        ''' <summary>
        ''' The chosen flag is kept for the object's lifetime; nothing else in the class assigns
        ''' _gravaLog.
        ''' </summary>
        Public Sub New(gravaLog As Boolean)
            _gravaLog = gravaLog
        End Sub

        ''' <summary>
        ''' Exposes VerificadorRegex to callers through a getter with no setter.
        ''' </summary>
        Public ReadOnly Property Verificador As System.Text.RegularExpressions.Regex
            Get
                Return VerificadorRegex
            End Get
        End Property

        ''' <summary>
        ''' Turns a raw return code into success or failure and records the reason. It reads the
        ''' error and warning codes the library holds for its last command. If any other native
        ''' function were called between the wrapped command and this method, the status of that
        ''' other call would be reported instead.
        ''' </summary>
        Private Function TrataRetorno(ByVal retornoUltimoMetodo As Integer) As Boolean
            ' Each description buffer has capacity 200. Through StringBuilder marshaling, this
            ' capacity bounds how much text each interpretation call can write back.
            Dim pszDescRet As New StringBuilder(200)
            Dim pszDescErro As New StringBuilder(200)
            Dim pszDescAviso As New StringBuilder(200)

            ' Both start at 0 and are filled ByRef by rStatusUltimoCmdInt_ECF_Daruma, whose own
            ' return code is not checked.
            Dim iErro As Integer
            Dim iAviso As Integer

            ' Runs first because it fetches the status of the command whose code arrived in
            ' retornoUltimoMetodo.
            DarumaFramework.rStatusUltimoCmdInt_ECF_Daruma(iErro, iAviso)
            ' The three interpretation calls only produce text for the log entry below. Their
            ' return codes are ignored and they have no effect on result.
            DarumaFramework.eInterpretarRetorno_ECF_Daruma(retornoUltimoMetodo, pszDescRet)
            DarumaFramework.eInterpretarErro_ECF_Daruma(iErro, pszDescErro)
            DarumaFramework.eInterpretarAviso_ECF_Daruma(iAviso, pszDescAviso)

            ' Only a warning code of exactly 1 sets PoucoPapel; any other value, including 0,
            ' clears it.
            PoucoPapel = iAviso = 1

            ' Only error code 72 sets SemPapel. Any other non-zero error still makes the method
            ' return False but leaves SemPapel False.
            SemPapel = iErro = 72

            ' Success needs both a positive return and no error code. For example, return 1 with
            ' error 0 gives True; return 1 with error 72 gives False and SemPapel True; return 0
            ' or any negative value gives False whatever the error. A warning alone never causes
            ' False, so return 1 with warning 1 gives True with PoucoPapel set.
            Dim result = If(retornoUltimoMetodo >= 1 AndAlso iErro = 0, True, False)
            ' One entry per check records the raw code, the Boolean result, and both codes with
            ' their descriptions, with _gravaLog passed as the enable flag.
            FuncoesAuxiliares.gravaLog("TrataRetorno", "[" & retornoUltimoMetodo & "]", "[" & result.ToString & "]", "descRetorno = [" & pszDescRet.ToString & "], " & _
                     "codErro = [" & iErro & "], descErro = [" & pszDescErro.ToString & "], " & _
                     "codAviso = [" & iAviso & "], descAviso = [" & pszDescAviso.ToString & "]", _gravaLog, LogType.Information)

            Return result
        End Function

        ''' <summary>
        ''' Changes a library configuration key to pszValor. Both strings are passed unchanged, and
        ''' success is judged by TrataRetorno.
        ''' </summary>
        Public Function regAlterarValor_Daruma(pszChave As String, pszValor As String) As Boolean
            Dim retornoUltimoMetodo As Integer

            retornoUltimoMetodo = DarumaFramework.regAlterarValor_Daruma(pszChave, pszValor)

            ' The logging pattern shared by the wrappers: the current method from reflection, the
            ' raw code as text, Nothing for the description, then the arguments in call order.
            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszChave, pszValor)
            ' Returning through TrataRetorno also refreshes PoucoPapel and SemPapel for the caller
            ' to read after the call.
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' The CPF, name and address strings reach the library exactly as given, so any formatting
        ''' or blank handling is up to the caller.
        ''' </summary>
        Public Function iCFAbrir_ECF_Daruma(ByVal pszCPF As String, ByVal pszNome As String, ByVal pszEndereco As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFAbrir_ECF_Daruma(pszCPF, pszNome, pszEndereco)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszCPF, pszNome, pszEndereco)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' All eight sale fields are strings passed through untouched. Quantity and unit price must
        ''' already be formatted as the library expects, because nothing here converts numbers.
        ''' </summary>
        Public Function iCFVender_ECF_Daruma(ByVal pszCargaTributaria As String, ByVal pszQuantidade As String, ByVal pszPrecoUnitario As String, ByVal pszTipoDescAcresc As String, ByVal pszValorDescAcresc As String, ByVal pszCodigoItem As String, ByVal pszUnidadeMedida As String, ByVal pszDescricaoItem As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFVender_ECF_Daruma(pszCargaTributaria, pszQuantidade, pszPrecoUnitario, pszTipoDescAcresc, pszValorDescAcresc, pszCodigoItem, pszUnidadeMedida, pszDescricaoItem)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszCargaTributaria, pszQuantidade, pszPrecoUnitario, pszTipoDescAcresc,
                     pszValorDescAcresc, pszCodigoItem, pszUnidadeMedida, pszDescricaoItem)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' The discount-or-surcharge type and value go to the library as text; an invalid
        ''' combination shows up only as a False result and a logged error description.
        ''' </summary>
        Public Function iCFTotalizarCupom_ECF_Daruma(ByVal pszTipoDescAcresc As String, ByVal pszValorDescAcresc As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFTotalizarCupom_ECF_Daruma(pszTipoDescAcresc, pszValorDescAcresc)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszTipoDescAcresc, pszValorDescAcresc)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' The payment form and the formatted value are passed through as strings. The library's
        ''' answer is reduced to True or False by TrataRetorno.
        ''' </summary>
        Public Function iCFEfetuarPagamentoFormatado_ECF_Daruma(ByVal pszFormaPgto As String, ByVal pszValor As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFEfetuarPagamentoFormatado_ECF_Daruma(pszFormaPgto, pszValor)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszFormaPgto, pszValor)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Closes the coupon with pszMensagem. Because TrataRetorno runs here too, the paper flags
        ''' afterwards describe this closing command.
        ''' </summary>
        Public Function iCFEncerrarConfigMsg_ECF_Daruma(ByVal pszMensagem As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFEncerrarConfigMsg_ECF_Daruma(pszMensagem)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszMensagem)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' The item number arrives as text and is not range-checked here. A number the printer
        ''' rejects is reported only through the error code and a False result.
        ''' </summary>
        Public Function iCFCancelarItem_ECF_Daruma(ByVal pszNumItem As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFCancelarItem_ECF_Daruma(pszNumItem)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszNumItem)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Takes no arguments, so the log call receives Nothing in place of an argument list.
        ''' </summary>
        Public Function iCFCancelarUltimoItem_ECF_Daruma() As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iCFCancelarUltimoItem_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, Nothing)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Uses ret instead of retornoUltimoMetodo but keeps the same order: native call, log,
        ''' TrataRetorno.
        ''' </summary>
        Public Function iCFCancelar_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCFCancelar_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' The start and end strings bound the range to read and are passed as given. The wrapper
        ''' does not check that start precedes end.
        ''' </summary>
        Public Function iMFLerSerial_ECF_Daruma(ByVal pszInicial As String, ByVal pszFinal As String) As Boolean
            Dim retornoUltimoMetodo As Integer

            retornoUltimoMetodo = DarumaFramework.iMFLerSerial_ECF_Daruma(pszInicial, pszFinal)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszInicial, pszFinal)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Same shape as iMFLerSerial_ECF_Daruma, with the two range bounds handed over unchanged.
        ''' </summary>
        Public Function iMFLer_ECF_Daruma(ByVal pszInicial As String, ByVal pszFinal As String) As Boolean
            Dim retornoUltimoMetodo As Integer

            retornoUltimoMetodo = DarumaFramework.iMFLer_ECF_Daruma(pszInicial, pszFinal)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszInicial, pszFinal)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Forwards the four report parameters as plain strings; their valid combinations are
        ''' decided by the library, not checked here.
        ''' </summary>
        Public Function rGerarRelatorio_ECF_Daruma(ByVal pszRelatorio As String, ByVal pszTipo As String, ByVal pszInicial As String, ByVal pszFinal As String) As Boolean
            Dim retornoUltimoMetodo As Integer

            retornoUltimoMetodo = DarumaFramework.rGerarRelatorio_ECF_Daruma(pszRelatorio, pszTipo, pszInicial, pszFinal)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszRelatorio, pszTipo, pszInicial, pszFinal)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Takes no input; the outcome depends entirely on the printer's answer as judged by
        ''' TrataRetorno.
        ''' </summary>
        Public Function iLeituraX_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iLeituraX_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Date and time are passed as strings without parsing, so their format is the caller's
        ''' responsibility.
        ''' </summary>
        Public Function iReducaoZ_ECF_Daruma(pszData As String, pszHora As String) As Boolean
            Dim retornoUltimoMetodo As Integer

            retornoUltimoMetodo = DarumaFramework.iReducaoZ_ECF_Daruma(pszData, pszHora)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszData, pszHora)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' pszRelatorios is a buffer the library can write into, up to the capacity the caller gave
        ''' it. Its content after the call is what gets logged.
        ''' </summary>
        Public Function rLerRG_ECF_Daruma(pszRelatorios As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rLerRG_ECF_Daruma(pszRelatorios)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszRelatorios.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' The separator string tells the library how to split pszValor; the three strings go
        ''' through unchanged.
        ''' </summary>
        Public Function confCadastrar_ECF_Daruma(pszCadastrar As String, pszValor As String, pszSeparador As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.confCadastrar_ECF_Daruma(pszCadastrar, pszValor, pszSeparador)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszCadastrar, pszValor, pszSeparador)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' pszValor receives the key's value through StringBuilder marshaling, so the caller must
        ''' size it. The logged text is read after the call.
        ''' </summary>
        Public Function regRetornaValorChave_DarumaFramework(pszProduto As String, pszChave As String, pszValor As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.regRetornaValorChave_DarumaFramework(pszProduto, pszChave, pszValor)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszProduto, pszChave, pszValor.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Sends the item's Index as text and passes the filled buffer to the item's Format. It
        ''' then logs the item's Description with the buffer text. Format runs before TrataRetorno,
        ''' so it gets the buffer even when the command failed.
        ''' </summary>
        Public Function rRetornarInformacao_ECF_Daruma(darumaInfoItem As DarumaInfoItem, pszRetornar As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rRetornarInformacao_ECF_Daruma(CStr(darumaInfoItem.Index), pszRetornar)

            darumaInfoItem.Format(pszRetornar)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, darumaInfoItem.Description, CStr(darumaInfoItem.Index), pszRetornar.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Returns only the text. Nothing is logged and TrataRetorno is not called, so the native
        ''' return code is discarded and PoucoPapel and SemPapel keep their earlier values.
        ''' </summary>
        Public Function rRetornarInformacao_ECF_Daruma(darumaInfoItem As DarumaInfoItem, length As Integer) As String
            ' length is used both as the buffer capacity and as the cut-off passed to Truncate
            ' below.
            Dim pszRetornar As New StringBuilder(length)

            Call DarumaFramework.rRetornarInformacao_ECF_Daruma(CStr(darumaInfoItem.Index), pszRetornar)

            Dim result = pszRetornar.ToString
            ' Null or empty text is returned unchanged. Otherwise it goes through
            ' FuncoesAuxiliares.Truncate with length and is trimmed, so a reply of " 1 " comes
            ' back as "1".
            If Not String.IsNullOrEmpty(result) Then result = FuncoesAuxiliares.Truncate(result, length).Trim
            Return result

        End Function

        ''' <summary>
        ''' Opens the report named by pszNomeRG; the name is passed unchanged and any rejection
        ''' appears as a False result.
        ''' </summary>
        Public Function iRGAbrir_ECF_Daruma(pszNomeRG As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iRGAbrir_ECF_Daruma(pszNomeRG)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszNomeRG)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Opens the report without naming one. Like the other no-argument wrappers, it logs
        ''' Nothing for its arguments.
        ''' </summary>
        Public Function iRGAbrirPadrao_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iRGAbrirPadrao_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Unlike the other wrappers, this calls ImprimirNoRelatorioGerencial rather than the
        ''' native function directly. That call's code is then logged and checked by TrataRetorno in
        ''' the usual way.
        ''' </summary>
        Public Function iRGImprimirTexto_ECF_Daruma(pszTexto As String) As Boolean
            Dim ret As Integer
            ret = ImprimirNoRelatorioGerencial(pszTexto)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszTexto)
            Return TrataRetorno(ret)
        End Function


        ''' <summary>
        ''' Sends text straight to the report print function and returns the raw code. Nothing is
        ''' logged and TrataRetorno is not called, so callers must interpret the code themselves and
        ''' the paper flags stay unchanged.
        ''' </summary>
        Protected Overrides Function ImprimirTexto(texto As String) As Integer
            'método também permite imprimir codigo de barras tbm, exemplo: 
            '       "<code128><h50><w2><ean13>1234567890112</ean13></w2></h50></code128>" 
            'dá pra ter mais txt é possível tb ver os possíveis código de barras no alto da página http://www.darumasc.com.br/images/Duma_Manual_Integracao.zip
            Return DarumaFramework.iRGImprimirTexto_ECF_Daruma(texto)
        End Function

        ''' <summary>
        ''' Upper-cases the code and wraps it in the tag string before printing it through the same
        ''' report text function as ImprimirTexto. For example, "ab12" becomes
        ''' "&lt;code128&gt;&lt;h60&gt;&lt;w2&gt;&lt;txt&gt;AB12&lt;/txt&gt;&lt;/w2&gt;&lt;/h60&gt;&lt;/code128&gt;".
        ''' The raw code is returned without logging or TrataRetorno.
        ''' </summary>
        Protected Overrides Function ImprimirCodigoBarras(codigo As String) As Integer
            Dim ret As Integer = 0

            ret = DarumaFramework.iRGImprimirTexto_ECF_Daruma(String.Format("<code128><h60><w2><txt>{0}</txt></w2></h60></code128>", UCase(codigo)))

            Return ret
        End Function

        ''' <summary>
        ''' Closes the open report; the result comes from TrataRetorno like the other wrappers.
        ''' </summary>
        Public Function iRGFechar_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iRGFechar_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' piStatusCF is passed ByRef through to the library, so the caller's variable holds the
        ''' status number afterwards. Both logged values are read after the call returns.
        ''' </summary>
        Public Function rCFVerificarStatus_ECF_Daruma(cStatusCF As StringBuilder, ByRef piStatusCF As Integer) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rCFVerificarStatus_ECF_Daruma(cStatusCF, piStatusCF)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, cStatusCF.ToString, CStr(piStatusCF))
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' pszRet receives the library's version text. Its capacity, set by the caller, limits how
        ''' much can be written.
        ''' </summary>
        Public Function eVerificarVersaoDLL_Daruma(pszRet As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.eVerificarVersaoDLL_Daruma(pszRet)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszRet.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Date and time come back in two separate caller-sized buffers, logged after the call in
        ''' that order.
        ''' </summary>
        Public Function rDataHoraImpressora_ECF_Daruma(pszData As StringBuilder, pszHora As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rDataHoraImpressora_ECF_Daruma(pszData, pszHora)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszData.ToString, pszHora.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' iIndice selects which status is queried. IStatus is written back ByRef and logged next
        ''' to the index.
        ''' </summary>
        Public Function rConsultaStatusImpressoraInt_ECF_Daruma(iIndice As Integer, ByRef IStatus As Integer) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rConsultaStatusImpressoraInt_ECF_Daruma(iIndice, IStatus)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, CStr(iIndice), CStr(IStatus))
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' zPendente is filled by the library and logged as returned; callers read its text for the
        ''' answer, while the Boolean only reports whether the query itself succeeded.
        ''' </summary>
        Public Function rVerificarReducaoZ_ECF_Daruma(zPendente As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rVerificarReducaoZ_ECF_Daruma(zPendente)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, zPendente.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' pszRetorno is a caller-sized output buffer; its content is logged after the call and
        ''' left for the caller to parse.
        ''' </summary>
        Public Function rRetornarVendaBruta_ECF_Daruma(pszRetorno As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rRetornarVendaBruta_ECF_Daruma(pszRetorno)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszRetorno.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Takes no arguments. The Boolean result follows the same TrataRetorno rule as the
        ''' printing commands.
        ''' </summary>
        Public Function eAbrirGaveta_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.eAbrirGaveta_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' The payment form, instalment count, origin document and value go to the library
        ''' unchanged as strings.
        ''' </summary>
        Public Function iCCDAbrirSimplificado_ECF_Daruma(pszFormaPgto As String, pszParcelas As String, pszDocOrigem As String, pszValor As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCCDAbrirSimplificado_ECF_Daruma(pszFormaPgto, pszParcelas, pszDocOrigem, pszValor)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszFormaPgto, pszParcelas, pszDocOrigem, pszValor)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Prints pszTexto through the credit/debit voucher function, which is separate from the
        ''' report text function used by ImprimirTexto.
        ''' </summary>
        Public Function iCCDImprimirTexto_ECF_Daruma(pszTexto As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCCDImprimirTexto_ECF_Daruma(pszTexto)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszTexto)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Closes the voucher; a failure shows up as False and a logged error description.
        ''' </summary>
        Public Function iCCDFechar_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCCDFechar_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Reverses the voucher with no arguments, judged by TrataRetorno like every wrapper here.
        ''' </summary>
        Public Function iCCDEstornarPadrao_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCCDEstornarPadrao_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Value and message are passed as text; the value must already be in the format the
        ''' library accepts.
        ''' </summary>
        Public Function iSangria_ECF_Daruma(ByVal pszValor As String, ByVal pszMensagem As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iSangria_ECF_Daruma(pszValor, pszMensagem)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszValor, pszMensagem)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Same two-string shape as iSangria_ECF_Daruma, forwarded unchanged.
        ''' </summary>
        Public Function iSuprimento_ECF_Daruma(ByVal pszValor As String, ByVal pszMensagem As String) As Boolean
            Dim retornoUltimoMetodo As Integer
            retornoUltimoMetodo = DarumaFramework.iSuprimento_ECF_Daruma(pszValor, pszMensagem)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, retornoUltimoMetodo.ToString, Nothing, pszValor, pszMensagem)
            Return TrataRetorno(retornoUltimoMetodo)
        End Function

        ''' <summary>
        ''' Opens the non-fiscal document with default settings and no arguments.
        ''' </summary>
        Public Function iCNFAbrirPadrao_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCNFAbrirPadrao_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' pszIndice is the index as text; neither it nor the value is validated before the call.
        ''' </summary>
        Public Function iCNFReceberSemDesc_ECF_Daruma(pszIndice As String, pszValor As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCNFReceberSemDesc_ECF_Daruma(pszIndice, pszValor)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszIndice, pszValor)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Mirrors iCFTotalizarCupom_ECF_Daruma for the non-fiscal document: type and value strings
        ''' go through unchanged.
        ''' </summary>
        Public Function iCNFTotalizarComprovante_ECF_Daruma(pszTipoDescAcresc As String, pszValorDescAcresc As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCNFTotalizarComprovante_ECF_Daruma(pszTipoDescAcresc, pszValorDescAcresc)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszTipoDescAcresc, pszValorDescAcresc)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Payment for the non-fiscal document, with form and value passed as given.
        ''' </summary>
        Public Function iCNFEfetuarPagamentoFormatado_ECF_Daruma(pszFormaPgto As String, pszValor As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCNFEfetuarPagamentoFormatado_ECF_Daruma(pszFormaPgto, pszValor)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszFormaPgto, pszValor)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Ends the non-fiscal document with pszMensagem; the paper flags afterwards describe this
        ''' command.
        ''' </summary>
        Public Function iCNFEncerrar_ECF_Daruma(pszMensagem As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCNFEncerrar_ECF_Daruma(pszMensagem)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszMensagem)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Cancels the non-fiscal document; no arguments, so Nothing is logged in their place.
        ''' </summary>
        Public Function iCNFCancelar_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.iCNFCancelar_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Selects the product name the library works with, passed as given.
        ''' </summary>
        Public Function eDefinirProduto_Daruma(pszProduto As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.eDefinirProduto_Daruma(pszProduto)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszProduto)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' intiTipo goes to the library as an Integer and is converted to text only for the log.
        ''' </summary>
        Public Function eDefinirModoRegistro_Daruma(intiTipo As Integer) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.eDefinirModoRegistro_Daruma(intiTipo)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, CStr(intiTipo))
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Type, start and end are strings passed unchanged. Where the library writes its output is
        ''' not controlled here.
        ''' </summary>
        Public Function rGerarEspelhoMFD_ECF_Daruma(pszTipo As String, pszInicial As String, pszFinal As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rGerarEspelhoMFD_ECF_Daruma(pszTipo, pszInicial, pszFinal)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszTipo, pszInicial, pszFinal)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' pszDados is filled by the library and logged; the caller must give it enough capacity.
        ''' </summary>
        Public Function rRetornarDadosReducaoZ_ECF_Daruma(pszDados As StringBuilder) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rRetornarDadosReducaoZ_ECF_Daruma(pszDados)

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszDados.ToString)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Passes True instead of _gravaLog, so this call is logged whatever the constructor chose.
        ''' TrataRetorno still uses _gravaLog for its own entry.
        ''' </summary>
        Public Function rEfetuarDownloadMF_ECF_Daruma(pszNomeArquivo As String) As Boolean
            Dim ret As Integer
            ret = DarumaFramework.rEfetuarDownloadMF_ECF_Daruma(pszNomeArquivo)

            FuncoesAuxiliares.gravaLog(True, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, pszNomeArquivo)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Returns an Integer by converting TrataRetorno's Boolean with CInt. In Visual Basic this
        ''' gives -1 for success and 0 for failure, not the native code. Like the MF download, it
        ''' always passes True to gravaLog.
        ''' </summary>
        Public Function rEfetuarDownloadMFD_ECF_Daruma(tipoFiltro As String, filtroInicial As String, filtroFinal As String, pszNomeArquivo As String) As Integer
            Dim ret As Integer
            ret = DarumaFramework.rEfetuarDownloadMFD_ECF_Daruma(tipoFiltro, filtroInicial, filtroFinal, pszNomeArquivo)

            FuncoesAuxiliares.gravaLog(True, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, tipoFiltro, filtroInicial, filtroFinal, pszNomeArquivo)
            Return CInt(TrataRetorno(ret))
        End Function

        ''' <summary>
        ''' Takes no arguments; the Boolean follows the same TrataRetorno rule.
        ''' </summary>
        Public Function confDesabilitarHorarioVerao_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.confDesabilitarHorarioVerao_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Counterpart of confDesabilitarHorarioVerao_ECF_Daruma with the same call, log and check
        ''' sequence.
        ''' </summary>
        Public Function confHabilitarHorarioVerao_ECF_Daruma() As Boolean
            Dim ret As Integer
            ret = DarumaFramework.confHabilitarHorarioVerao_ECF_Daruma()

            FuncoesAuxiliares.gravaLog(_gravaLog, System.Reflection.MethodBase.GetCurrentMethod, ret.ToString, Nothing, Nothing)
            Return TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Reads one character of the HorarioVerao item through the unlogged string overload.
        ''' Because that overload skips TrataRetorno, this query never changes PoucoPapel or
        ''' SemPapel.
        ''' </summary>
        Public Function eRetornarImpressoraHorarioVerao() As Boolean
            Dim info = DarumaInfo.HorarioVerao
            ' Returned text that is empty or not numeric leaves 0, so it is reported as False. Only
            ' one character is requested, so any non-zero digit counts as enabled.
            Dim horarioVerao As Integer
            Integer.TryParse(rRetornarInformacao_ECF_Daruma(info, 1), horarioVerao)
            Return horarioVerao <> 0
        End Function

        ''' <summary>
        ''' Private holder of the Shared P/Invoke declarations for DarumaFrameWork.dll, each
        ''' returning the library's integer code. String parameters are marshaled as input text.
        ''' StringBuilder parameters are writable buffers whose capacity the caller sets, and ByRef
        ''' Integer parameters receive values from the library.
        ''' </summary>
        Private Class DarumaFramework

            ''' <summary>
            ''' Every member is Shared, so calls go through the class name and need no instance.
            ''' </summary>
            Sub New()
            End Sub


            '1 Funções de Cupom Fiscal

            '1.1 Funções de Abertura do Documento

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFAbrir_ECF_Daruma(ByVal pszCPF As String, ByVal pszNome As String, ByVal pszEndereco As String) As Integer
            End Function

            '1.2 Funções de Venda

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFVender_ECF_Daruma(ByVal pszCargaTributaria As String, ByVal pszQuantidade As String, ByVal pszPrecoUnitario As String, ByVal pszTipoDescAcresc As String, ByVal pszValorDescAcresc As String, ByVal pszCodigoItem As String, ByVal pszUnidadeMedida As String, ByVal pszDescricaoItem As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFCancelarItem_ECF_Daruma(ByVal pszNumItem As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFCancelarUltimoItem_ECF_Daruma() As Integer
            End Function

            '1.3 Funções de Fechamento do Documento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFTotalizarCupom_ECF_Daruma(ByVal pszTipoDescAcresc As String, ByVal pszValorDescAcresc As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFEfetuarPagamentoFormatado_ECF_Daruma(ByVal pszFormaPgto As String, ByVal pszValor As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFEncerrarConfigMsg_ECF_Daruma(ByVal pszMensagem As String) As Integer
            End Function

            '1.4 Funções de Cancelamento do Documento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFCancelar_ECF_Daruma() As Integer
            End Function

            '1.5 Consulta de Status do Cupom Fiscal
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rCFVerificarStatus_ECF_Daruma(ByVal cStatusCF As StringBuilder, ByRef piStatusCF As Integer) As Integer
            End Function


            '2 Funções dos Documentos Financeiros Internos CNF e CCD

            '2.1 Funções dos Comprovantes Não-Fiscais Vinculados
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCNFAbrirPadrao_ECF_Daruma() As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCNFReceberSemDesc_ECF_Daruma(ByVal pszIndice As String, ByVal pszValor As String) As Integer
            End Function

            '2.1.1 Funções de Fechamento do Documento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCNFTotalizarComprovante_ECF_Daruma(ByVal pszTipoDescAcresc As String, ByVal pszValorDescAcresc As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCNFEfetuarPagamentoFormatado_ECF_Daruma(ByVal pszFormaPgto As String, ByVal pszValor As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCNFEncerrar_ECF_Daruma(ByVal pszMensagem As String) As Integer
            End Function

            '2.1.2 Funções de Cancelamento do Documento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCNFCancelar_ECF_Daruma() As Integer
            End Function


            '3 Funções dos Laudos de Relatórios Gerenciais

            '3.1 Funções de Impressão
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rGerarEspelhoMFD_ECF_Daruma(ByVal pszTipo As String, ByVal pszInicial As String, ByVal pszFinal As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rGerarRelatorio_ECF_Daruma(ByVal pszRelatorio As String, ByVal pszTipo As String, ByVal pszInicial As String, ByVal pszFinal As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iRGAbrir_ECF_Daruma(ByVal pszNomeRG As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iRGAbrirPadrao_ECF_Daruma() As Integer
            End Function

            ''' <summary>
            ''' Used by both ImprimirTexto and ImprimirCodigoBarras. Any markup tags travel inside
            ''' pszTexto itself.
            ''' </summary>
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iRGImprimirTexto_ECF_Daruma(ByVal pszTexto As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iRGFechar_ECF_Daruma() As Integer
            End Function


            '4 Funções dos Comprovantes de Crédito ou Débito (CCD)
            '4.1 Funções de Abertura do Documento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCCDAbrirSimplificado_ECF_Daruma(ByVal pszFormaPgto As String, ByVal pszParcelas As String, ByVal pszDocOrigem As String, ByVal pszValor As String) As Integer
            End Function

            '4.2 Funções de Impressão
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCCDImprimirTexto_ECF_Daruma(ByVal pszTexto As String) As Integer
            End Function

            '4.3 Funções de Fechamento do Documento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCCDFechar_ECF_Daruma() As Integer
            End Function

            '4.4 Funções de Cancelamento
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCCDEstornarPadrao_ECF_Daruma() As Integer
            End Function


            '5 Funções de Memória Fiscal

            '5.2 Leitura
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iMFLerSerial_ECF_Daruma(ByVal pszInicial As String, ByVal pszFinal As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iMFLer_ECF_Daruma(ByVal pszInicial As String, ByVal pszFinal As String) As Integer
            End Function


            '7 Outras Funções

            '7.1 Funções Comuns a Documentos Fiscais e Gerencial

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eAcionarGuilhotina_ECF_Daruma(ByVal pszTipoCorte As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iLeituraX_ECF_Daruma() As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iSangria_ECF_Daruma(ByVal pszValor As String, ByVal pszMensagem As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iSuprimento_ECF_Daruma(ByVal pszValor As String, ByVal pszMensagem As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iReducaoZ_ECF_Daruma(ByVal pszData As String, ByVal pszHora As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eAbrirGaveta_ECF_Daruma() As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rLerRG_ECF_Daruma(ByVal pszRelatorios As StringBuilder) As Integer
            End Function

            '7.2 Funções Gerais

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rDataHoraImpressora_ECF_Daruma(ByVal pszData As StringBuilder, ByVal pszHora As StringBuilder) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rVerificarReducaoZ_ECF_Daruma(ByVal zPendente As StringBuilder) As Integer
            End Function

            ''' <summary>
            ''' IStatus is ByRef, so the status number is written back into the variable the wrapper
            ''' passes along.
            ''' </summary>
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rConsultaStatusImpressoraInt_ECF_Daruma(ByVal iIndice As Integer, ByRef IStatus As Integer) As Integer
            End Function

            ''' <summary>
            ''' pszIndice is text, which is why both wrappers apply CStr to DarumaInfoItem.Index
            ''' before calling.
            ''' </summary>
            <DllImport("DarumaFrameWork.dll")> _
             Public Shared Function rRetornarInformacao_ECF_Daruma(ByVal pszIndice As String, ByVal pszRetornar As StringBuilder) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rRetornarDadosReducaoZ_ECF_Daruma(ByVal pszDados As StringBuilder) As Integer
            End Function


            '7.3 Funções de para Tratagem de Erros (ver comentário do arquivo: Tabela_Erros_Framework.txt)
            '7.3.1 Funções para Tratagem de Erros
            '7.3.2 Funções para Tratagem de Avisos

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rStatusUltimoCmdInt_ECF_Daruma(ByRef iErro As Integer, ByRef iAviso As Integer) As Integer
            End Function

            ''' <summary>
            ''' Fills pszDescErro with text for an error code; TrataRetorno uses it only to build
            ''' the log entry.
            ''' </summary>
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eInterpretarErro_ECF_Daruma(ByVal iErro As Integer, ByVal pszDescErro As StringBuilder) As Integer
            End Function

            ''' <summary>
            ''' Counterpart for warning codes, again used only to build TrataRetorno's log entry.
            ''' </summary>
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eInterpretarAviso_ECF_Daruma(ByVal iAviso As Integer, ByVal pszDescAviso As StringBuilder) As Integer
            End Function

            '7.3.3 Funções para Tratagem de Retornos
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eInterpretarRetorno_ECF_Daruma(ByVal iRetorno As Integer, ByVal pszDescRet As StringBuilder) As Integer
            End Function

            '7.4.1 Funções Relacionadas a DLL
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eDefinirModoRegistro_Daruma(ByVal intiTipo As Integer) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
             Public Shared Function eVerificarVersaoDLL_Daruma(ByVal pszRet As StringBuilder) As Integer
            End Function

            '7.4.2 Funções para Manipular o Registro do Windows
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function regRetornaValorChave_DarumaFramework(ByVal pszProduto As String, ByVal pszChave As String, ByVal pszValor As StringBuilder) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
             Public Shared Function regAlterarValor_Daruma(ByVal pszChave As String, ByVal pszValor As String) As Integer
            End Function

            '7.5 Funções de Configuração Estendidas
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function confCadastrar_ECF_Daruma(ByVal pszCadastrar As String, ByVal pszValor As String, ByVal pszSeparador As String) As Integer
            End Function


            '7.7 Fução EAD

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rRetornarVendaBruta_ECF_Daruma(ByVal pszRetorno As StringBuilder) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function eDefinirProduto_Daruma(ByVal pszProduto As String) As Integer
            End Function

            ' * rEfetuarDownloadMF_ECF_Daruma : Efetua o download da ultima Memória Fiscal ("MF.TXT").
            ' * Este método deve ser utilizado no caso de falhas na impressora, ao testar um equipamento novo ou quando
            ' * não houver um procedimento adequado de salvar a Memória Fiscal (backup).
            ' * 
            ' * Parâmetros: 
            ' *         pszNomeArquivo : Indica o caminho e o nome do arquivo que será gerado. 
            ' *                          Deve ser informado o nome do arquivo que será recuperado e sua extensão.
            ' *                          Exemplo: 
            ' *                              C:\PAFECF\MF.TXT
            ' * 
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rEfetuarDownloadMF_ECF_Daruma(pszNomeArquivo As String) As Integer
            End Function

            ''' <summary>
            ''' Takes a filter type, start and end values and a destination file name, all as
            ''' strings.
            ''' </summary>
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function rEfetuarDownloadMFD_ECF_Daruma(tipoFiltro As String, filtroInicial As String, filtroFinal As String, pszNomeArquivo As String) As Integer
            End Function

            '7.8 Funções de Horário de Verão
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function confDesabilitarHorarioVerao_ECF_Daruma() As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function confHabilitarHorarioVerao_ECF_Daruma() As Integer
            End Function


            '---------------------------------------------------------------------------------------------
            '' Funções adicionadas em 04/01/2013
            '---------------------------------------------------------------------------------------------
            'Adicionado conforme a página 36 da última versão da Daruma do framework
            '05/07/2013
            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iCFLancarAcrescimoItem_ECF_Daruma(numeroItem As String, tipoAcrescimo As String, valorAcrescimo As String) As Integer
            End Function

            <DllImport("DarumaFrameWork.dll")> _
            Public Shared Function iImprimirCodigoBarras_ECF_Daruma(pszTipo As String, pszLargura As String, pszAltura As String, pszImprTexto As String, pszCodigo As String, pszOrientacao As String, pszTextoLivre As String) As Integer
            End Function

        End Class

    End Class
End Namespace
