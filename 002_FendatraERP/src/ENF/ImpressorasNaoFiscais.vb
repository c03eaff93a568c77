' Exposes a non-fiscal printer to COM clients as a thin wrapper. inicializa sets the thread
' culture to pt-BR and asks Gerenciador for the IImpressora that matches the model code, storing
' it and the logging flag in fields that every later call reads. Each public operation forwards to
' the stored printer's Fendatra_ method and brackets most calls with entry and exit log lines. Any
' exception becomes a logged entry plus the FRACASSO code 1. inicializa must run first, otherwise
' the printer calls fail and return 1.
Imports System.Runtime.InteropServices
Imports Fendatra.ERP.ENF.Impressoras

Namespace ENF

    ''' <summary>
    ''' ClassInterfaceType.None means COM clients see only the members of IImpressorasNaoFiscais,
    ''' the default interface named below, reached through the ProgId.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None)> _
    <ComVisible(True)> _
    <Guid("0309B9DB-EFA9-4754-BD51-5047919BFEB5")> _
    <ProgId("Activex.ImpressorasNaoFiscais")> _
    <ComDefaultInterface(GetType(IImpressorasNaoFiscais))> _
    Public Class ImpressorasNaoFiscais
        Implements IImpressorasNaoFiscais

        ''' <summary>
        ''' Set by inicializa and passed as the enable flag to every FuncoesAuxiliares.gravaLog call
        ''' except the three header lines; it stays False until inicializa succeeds with log =
        ''' "True".
        ''' </summary>
        Private gravaLog As Boolean

        ' ***************************************************** '
        ' *** ---------- CONSTANTES IMPRESSORA  --------------*** '
        ' ***************************************************** '
        Private Const SUCESSO As Integer = 0
        ''' <summary>
        ''' Returned by every public method when an exception is caught; a call that completes
        ''' returns whatever the printer returned instead.
        ''' </summary>
        Private Const FRACASSO As Integer = 1
        ' ***************************************************** '

        Private Impressora As IImpressora
        ' ***************************************************** '

        Private Function MensagemExcecaoParaLog(ByVal ex As Exception) As String
            ' Joins the message, stack trace and source with "<BR><BR>" between them, so one log
            ' field holds the whole exception.
            Return "Erro: " & ex.Message & "<BR><BR>" & ex.StackTrace & "<BR><BR>" & ex.Source
        End Function

        ''' <summary>
        ''' Only the value 0 (SUCESSO) is logged as Information; any other printer return, for
        ''' example 1 or -1, becomes a Warning.
        ''' </summary>
        Private Function DeterminaTipoLog(ByVal iRetorno As Integer) As LogType
            If iRetorno = SUCESSO Then
                Return LogType.Information
            Else
                Return LogType.Warning
            End If
        End Function

        ''' <summary>
        ''' The test is the reverse for string results: any non-empty text counts as Information and
        ''' anything else as a Warning.
        ''' </summary>
        Private Function DeterminaTipoLog(ByVal strRetorno As String) As LogType
            If strRetorno <> String.Empty Then
                Return LogType.Information
            Else
                Return LogType.Warning
            End If
        End Function

        ' ***************************************************** '

        Private ReadOnly Property ImpressoraNaoFiscal() As IImpressora
            Get
                ' Guards against calls made before inicializa or after a failed one; the calling
                ' method catches the thrown exception, logs it and returns FRACASSO.
                If IsNothing(Impressora) Then
                    Throw New Exception("O modelo de impressora não está definido. Verifique se o método inicializa foi executado antes de acessar as funções da Impressora Não Fiscal.")
                End If

                Return Me.Impressora
            End Get
        End Property

        ' ***************************************************** '

        Public Sub inicializa(ByVal modeloEnf As String, ByVal log As String) Implements IImpressorasNaoFiscais.inicializa
            Try
                ' Builds a pt-BR culture with two decimals, a comma decimal separator, dot
                ' grouping and 24-hour times; for example, 1234.5 formats as "1.234,50" under "N".
                Dim cultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("pt-BR")
                cultureInfo.NumberFormat.CurrencyDecimalDigits = 2
                cultureInfo.NumberFormat.CurrencyDecimalSeparator = ","
                cultureInfo.NumberFormat.CurrencyGroupSeparator = "."
                cultureInfo.NumberFormat.NumberDecimalDigits = 2
                cultureInfo.NumberFormat.NumberDecimalSeparator = ","
                cultureInfo.NumberFormat.NumberGroupSeparator = "."
                cultureInfo.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
                cultureInfo.DateTimeFormat.ShortTimePattern = "HH:mm"
                cultureInfo.DateTimeFormat.LongDatePattern = ""
                cultureInfo.DateTimeFormat.LongTimePattern = "HH:mm:ss"

                ' Applies only to the calling thread; code running on other threads keeps its own
                ' culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo
                System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo

                ' The comparison is a case-sensitive string match, so only the exact text "True"
                ' enables logging, and "true" or "1" leave it off.
                If log = "True" Then
                    ' These three header lines are written with the flag forced to True before the
                    ' printer is created, so they appear even if the model code is then rejected.
                    FuncoesAuxiliares.gravaLog("NOME DA FUNÇÃO", "PARÂMETROS", "RETORNO", "OUTROS", True, LogType.Information)
                    FuncoesAuxiliares.gravaLog("-", "-", "-", "Modelo ENF: " & modeloEnf, True, LogType.Information)
                    FuncoesAuxiliares.gravaLog("-", "-", "-", "Versão: " & Me.GetType().Assembly.GetName().Version.ToString, True, LogType.Information)

                    ' Logging is assigned only after NovaImpressora returns. If the model code is
                    ' rejected, gravaLog keeps its previous value and Impressora is cleared.
                    Impressora = New Gerenciador().NovaImpressora(modeloEnf, True)
                    gravaLog = True
                Else
                    ' Same factory call without logging; an unknown code throws here too and
                    ' reaches the Catch below.
                    Impressora = New Gerenciador().NovaImpressora(modeloEnf, False)
                    gravaLog = False
                End If
            Catch ex As Exception
                ' Clearing the field makes later calls through ImpressoraNaoFiscal fail instead of
                ' using a printer from an earlier inicializa. The error is logged with the current
                ' gravaLog flag, which is False unless an earlier call enabled it.
                Impressora = Nothing
                FuncoesAuxiliares.gravaLog("inicializa", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
            End Try
        End Sub

        ' ***************************************************** '

        Public Function CarregamentoDependencias() As Integer Implements IImpressorasNaoFiscais.CarregamentoDependencias
            ' Unlike the other operations, this one logs no entry or exit lines; only exceptions
            ' are logged.
            Try
                Return ImpressoraNaoFiscal.Fendatra_CarregamentoDependencias()
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("CarregamentoDependencias", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' The methods below share this pattern: log the entry, forward to the printer, log the
        ''' return as Information for 0 or Warning otherwise, and return it unchanged.
        ''' </summary>
        Public Function IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressorasNaoFiscais.IniciaComunicacao
            Try
                FuncoesAuxiliares.gravaLog("IniciaComunicacao", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                Dim retorno As Integer = ImpressoraNaoFiscal.Fendatra_IniciaComunicacao(porta)
                FuncoesAuxiliares.gravaLog("IniciaComunicacao", "-", retorno.ToString(), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("IniciaComunicacao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        Public Function FinalizaComunicacao() As Integer Implements IImpressorasNaoFiscais.FinalizaComunicacao
            Try
                FuncoesAuxiliares.gravaLog("FinalizaComunicacao", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                Dim retorno As Integer = ImpressoraNaoFiscal.Fendatra_FinalizaComunicacao()
                FuncoesAuxiliares.gravaLog("FinalizaComunicacao", "-", retorno.ToString(), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("FinalizaComunicacao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        Public Function VerificaImpressoraLigada() As Integer Implements IImpressorasNaoFiscais.VerificaImpressoraLigada
            Try
                FuncoesAuxiliares.gravaLog("VerificaImpressoraLigada", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                Dim retorno As Integer = ImpressoraNaoFiscal.Fendatra_VerificaImpressoraLigada()
                FuncoesAuxiliares.gravaLog("VerificaImpressoraLigada", "-", retorno.ToString(), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("VerificaImpressoraLigada", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ' ***************************************************** '

        Public Function Fendatra_ImprimeTexto(ByVal Texto As String) As Integer Implements IImpressorasNaoFiscais.Fendatra_ImprimeTexto
            Try
                ' The text is logged inside square brackets, so leading or trailing spaces stay
                ' visible in the log.
                FuncoesAuxiliares.gravaLog("ImprimeTexto", "[" & Texto & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Reads the Impressora field directly rather than the guarded property. Before
                ' inicializa this raises a NullReferenceException, which the Catch still turns
                ' into FRACASSO, but the log lacks the hint to run inicializa.
                Dim retorno As Integer = Impressora.Fendatra_ImprimeTexto(Texto)
                FuncoesAuxiliares.gravaLog("ImprimeTexto", "[" & Texto & "]", retorno.ToString(), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("ImprimeTexto", "[" & Texto & "]", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        Public Function Fendatra_ImprimeQrCode(ByVal Valor As String, ByVal Tamanho As String) As Integer Implements IImpressorasNaoFiscais.Fendatra_ImprimeQrCode
            Try
                ' The entry and exception lines log only Valor; the exit line adds Tamanho, which
                ' is passed to the printer unchanged.
                FuncoesAuxiliares.gravaLog("ImprimeQrCode", "[" & Valor & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                Dim retorno As Integer = Impressora.Fendatra_ImprimeQrCode(Valor, Tamanho)
                FuncoesAuxiliares.gravaLog("ImprimeQrCode", "[" & Valor & "], [" & Tamanho & "]", retorno.ToString(), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("ImprimeQrCode", "[" & Valor & "]", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        Public Function Fendatra_AcionaGuilhotina() As Integer Implements IImpressorasNaoFiscais.Fendatra_AcionaGuilhotina
            Try
                ' Logs nothing when the call completes; only an exception produces a log entry.
                Dim retorno As Integer = Impressora.Fendatra_AcionaGuilhotina()
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AcionaGuilhotina", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        Public Function AbreGaveta() As Integer Implements IImpressorasNaoFiscais.AbreGaveta
            Try
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Also uses the unguarded field, like the printing methods above, so an
                ' uninitialized printer fails here with a NullReferenceException.
                Dim retorno As Integer = Impressora.Fendatra_AbreGaveta()
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", retorno.ToString(), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As Exception
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ' ***************************************************** '

    End Class
End Namespace
