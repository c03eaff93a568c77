' Drives a cheque printer through native functions of BEMADP32.DLL and exposes it through the
' IImpressoraCheque interface. Each print request opens the port given to the constructor, locks
' the document, sends the cheque fields or the text, and closes the port in a Finally block, so no
' port stays open between calls. Raw DLL results go through Fendatra_TrataRetorno, and a mapped
' value of 1 is what the code treats as success. The public print methods then report 0 for
' success or 2 for any failure, including exceptions. Cheque fields are cut to fixed lengths and
' the amount is reformatted in pt-BR before sending, while the bank programming helpers pair a
' bank number with a coordinate string from RetornaCoordenadas.
Imports Fendatra.ERP.ImpressorasCheque

Namespace ImpressorasCheque.Impressoras
Public Class BematechDP20
    Implements Fendatra.ERP.ImpressorasCheque.IImpressoraCheque
    ''' <summary>
    ''' Port name kept from the constructor and passed to Bematech_DP_IniciaPorta on every print
    ''' call; nothing in the class changes it afterwards.
    ''' </summary>
    Dim PortaNum As String

#Region "Funções Dll da impressora de cheque"
    'funcoes dll
    Private Declare Function Bematech_DP_ImprimeTexto Lib "BEMADP32.DLL" (ByVal buffer As String, ByVal avancaLinha As Integer) As Integer

    ''' <summary>
    ''' Declare without a charset modifier marshals these String arguments as ANSI, so accented text
    ''' reaches the DLL as single-byte characters in the system code page.
    ''' </summary>
    Private Declare Function Bematech_DP_ImprimeCheque Lib "BEMADP32.DLL" (ByVal numeroBanco As String, ByVal valor As String, ByVal favorecido As String, ByVal cidade As String, ByVal data As String, ByVal mensagem As String) As Integer
    Private Declare Function Bematech_DP_IniciaPorta Lib "BEMADP32.DLL" (ByVal porta As String) As Integer
    Private Declare Function Bematech_DP_FechaPorta Lib "BEMADP32.DLL" () As Integer
    Private Declare Function Bematech_DP_TravaDocumento Lib "BEMADP32.DLL" (ByVal travaDocumento As Integer) As Integer
    Private Declare Function Bematech_DP_ProgramaBanco Lib "BEMADP32.DLL" (ByVal numeroBanco As String, ByVal coordenadas As String) As Integer
    ''' <summary>
    ''' Used by ProgramaBanco, which passes the coordinate string from RetornaCoordenadas.
    ''' </summary>
    Private Declare Function Bematech_DP_IncluiAlteraBanco Lib "BEMADP32.DLL" (ByVal numeroBanco As String, ByVal coordenadas As String) As Integer

    Private Declare Function Bematech_DP_ProgramaMoeda Lib "BEMADP32.dll" (ByVal MoedaSingular As String, ByVal MoedaPlural As String) As Integer
#End Region

    ''' <summary>
    ''' Only stores the port name; the port is opened and closed inside each print call instead, so
    ''' building the object does not touch the printer.
    ''' </summary>
    Public Sub New(ByVal Porta As String)
        MyBase.New()
        FuncoesAuxiliares.gravaLog("BematechDP20..ctor", Porta, "", "-", True, LogType.Information)
        PortaNum = Porta
    End Sub
    ''' <summary>
    ''' The dot is swapped for a comma before parsing, and the result's dots are stripped
    ''' afterwards. Parsing and output both use the pt-BR culture, so "1234.5" gives "1.234,50" and
    ''' then "1234,50". With 2 decimals, 16 characters is the most
    ''' that is kept afterwards.
    ''' </summary>
    Private Function FormataMonetario(ByVal Valor As String, ByVal CasasDecimais As Integer) As String
        ' A new pt-BR culture is built on each call, and its comma decimal separator and dot group
        ' separator drive both the parse and the output.
        Dim CulturaBR As New System.Globalization.CultureInfo("pt-BR")
        ' Because NumberStyles.Any is used, surrounding spaces, a leading sign or the pt-BR
        ' currency symbol are accepted by the parse.
        Return Double.Parse(Valor.Replace(".", ","), System.Globalization.NumberStyles.Any, CulturaBR).ToString("N" & CasasDecimais, CulturaBR).Replace(".", "")
    End Function

    ''' <summary>
    ''' Maps raw codes as follows: 0 to 0, 999 to -2, 2 to 2 and every other value to 1, so a raw 5
    ''' also becomes 1. The class also feeds already-mapped values back in, where 1 stays 1 and 0
    ''' and 2 are unchanged. Callers compare the result against 1 to detect success and return the
    ''' mapping of 0 or 2 as the final result.
    ''' </summary>
    Public Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements Fendatra.ERP.ImpressorasCheque.IImpressoraCheque.Fendatra_TrataRetorno
        'Trata o retorno da impressora.
        If fRetorno = 0 Then
            Return 0 'sucesso
        ElseIf fRetorno = 999 Then
            Return -2   'forçar nova tentativa de impressão perguntando se quer realmente cancelar
        ElseIf fRetorno = 2 Then
            Return 2    'erro na impressora, tentar conectar novamente
        Else
            Return 1    'erro de impressão
        End If
    End Function

    ''' <summary>
    ''' Every return goes through Fendatra_TrataRetorno(0) or Fendatra_TrataRetorno(2), so the
    ''' method yields 0 when the printer status maps to 1 and 2 for every other outcome.
    ''' </summary>
    Public Function Fendatra_ImprimeCheque(ByVal NumeroBanco As String, ByVal ValorCheque As String, ByVal Favorecido As String, ByVal Cidade As String, ByVal DataCheque As String) As Integer Implements Fendatra.ERP.ImpressorasCheque.IImpressoraCheque.Fendatra_ImprimeCheque
        'Metodo que imprime um cheque
        FuncoesAuxiliares.gravaLog("BematechDP20.Fendatra_ImprimeCheque", NumeroBanco, "", "-", True, LogType.Information)
        Try
            ' And does not short-circuit, so TravaDocumento runs even when IniciaPorta fails. Both
            ' results must map to 1 before anything is printed.
            If IniciaPorta() = 1 And TravaDocumento() = 1 Then

                ' Text is cut to 62 characters before Acentuacao runs, so the accent handling
                ' works on the shortened text. The city is cut to 21 characters the same way.
                Favorecido = FuncoesAuxiliares.Acentuacao(Mid(Favorecido, 1, 62))
                Cidade = FuncoesAuxiliares.Acentuacao(Mid(Cidade, 1, 21))

                ' Only the first three characters are sent, so "0341" becomes "034".
                NumeroBanco = Mid(NumeroBanco, 1, 3)
                ' A value that cannot be parsed throws here, and the Catch below turns it into
                ' status 2.
                ValorCheque = Mid(FormataMonetario(ValorCheque, 2), 1, 16)
                ' Keeps the first ten characters and removes the slashes, so a value in dd/mm/aaaa
                ' form becomes the eight characters ddmmaaaa.
                DataCheque = Replace(Mid(DataCheque, 1, 10), "/", "")

                ' ImprimeCheque already returns a mapped status, and that mapped value, not the
                ' raw DLL code, is what the next line logs.
                Dim ImpressoraStatus As Integer = ImprimeCheque(NumeroBanco, ValorCheque, Favorecido, Cidade, DataCheque)
                FuncoesAuxiliares.gravaLog("BematechDP20.Fendatra_ImprimeCheque", NumeroBanco, CStr(ImpressoraStatus), "-", True, LogType.Information)

                ' The status is mapped a second time. A mapped 1 stays 1 and counts as success
                ' here, while 0 or 2 lead to the failure return.
                If Fendatra_TrataRetorno(ImpressoraStatus) = 1 Then
                    Return Fendatra_TrataRetorno(0)
                Else
                    Return Fendatra_TrataRetorno(2)
                End If
            Else
                Return Fendatra_TrataRetorno(2)
            End If
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        Finally
            ' Runs on every path, including after exceptions and failed port or lock calls, so the
            ' close is attempted even when the port never opened. FechaPorta discards its own
            ' errors, so it cannot replace the return value.
            FechaPorta()
        End Try

    End Function


    ''' <summary>
    ''' Sends one line of text after accent handling and right-alignment, using the same open, lock,
    ''' print and close sequence as the cheque path. It returns 0 on success and 2 otherwise.
    ''' </summary>
    Public Function Fendatra_ImprimeTextoNaoFormatado(ByVal Texto As String) As Integer Implements Fendatra.ERP.ImpressorasCheque.IImpressoraCheque.Fendatra_ImprimeTextoNaoFormatado
        ' Acentuacao runs before the Try, so anything it throws reaches the caller directly and
        ' FechaPorta is not called.
        Texto = FuncoesAuxiliares.Acentuacao(Texto)
        Try
            ' Left-pads to 80 columns so the text prints right-aligned. Text longer than 80 characters
            ' makes the count negative, and that throws inside the Try, so it is returned as 2.
            Texto = New String(" "c, 80 - Texto.Length) + Texto

            ' And evaluates both sides, so the document lock is attempted even after the port
            ' fails to open.
            If IniciaPorta() = 1 And TravaDocumento() = 1 Then
                ' ImprimeTexto already maps the DLL result, and mapping it again keeps 1 as 1, the
                ' only value treated as success.
                If Fendatra_TrataRetorno(ImprimeTexto(Texto)) = 1 Then
                    Return Fendatra_TrataRetorno(0)
                Else
                    Return Fendatra_TrataRetorno(2)
                End If
            Else
                Return Fendatra_TrataRetorno(2)
            End If
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        Finally
            FechaPorta()
        End Try
    End Function

    ''' <summary>
    ''' Errors from the close call are discarded because this runs inside Finally blocks, where a
    ''' throw would hide the print result.
    ''' </summary>
    Private Sub FechaPorta()
        Try
            Bematech_DP_FechaPorta()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs before and after opening PortaNum, with the raw DLL return in the second entry, and
    ''' returns the mapped result. A mapped 1 lets the print methods continue, and any exception
    ''' becomes 2.
    ''' </summary>
    Public Function IniciaPorta() As Integer
        'Realiza a comunicação com a impressora
        FuncoesAuxiliares.gravaLog("BematechDP20.IniciaPorta", "", "", "-", True, LogType.Information)
        Try
            Dim retorno As Integer = Bematech_DP_IniciaPorta(PortaNum)
            FuncoesAuxiliares.gravaLog("BematechDP20.IniciaPorta", PortaNum, CStr(retorno), "-", True, LogType.Information)
            Return Fendatra_TrataRetorno(retorno)
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try
    End Function
    ''' <summary>
    ''' Calls the lock function with flag 1 and logs both the flag and the raw return before mapping
    ''' it; an exception maps to 2.
    ''' </summary>
    Public Function TravaDocumento() As Integer
        'Travamento da impressora em modo de espera
        FuncoesAuxiliares.gravaLog("BematechDP20.TravaDocumento", "", "", "-", True, LogType.Information)
        Try
            Dim retorno As Integer = Bematech_DP_TravaDocumento(1)
            FuncoesAuxiliares.gravaLog("BematechDP20.TravaDocumento", CStr(1), CStr(retorno), "-", True, LogType.Information)
            Return Fendatra_TrataRetorno(retorno)
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try
    End Function
    ''' <summary>
    ''' The text caller in this class opens and locks the port before calling this. It passes 1 as
    ''' the line-advance argument and maps the DLL result, or returns 2 if the native call throws.
    ''' </summary>
    Public Function ImprimeTexto(ByVal texto As String) As Integer
        Try
            'Método que imprime um texto na impressora
            Return Fendatra_TrataRetorno(Bematech_DP_ImprimeTexto(texto, 1))
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try
    End Function
    ''' <summary>
    ''' Passes an empty message string to the DLL and returns the mapped status, or 2 if the native
    ''' call throws.
    ''' </summary>
    Private Function ImprimeCheque(ByVal NumeroBanco As String, ByVal ValorCheque As String, ByVal Favorecido As String, ByVal Cidade As String, ByVal DataCheque As String) As Integer
        Try
            Dim mensagem As String = ""
            Dim impressorastatus As Integer
            impressorastatus = Fendatra_TrataRetorno(Bematech_DP_ImprimeCheque(NumeroBanco, ValorCheque, Favorecido, Cidade, DataCheque, mensagem))

            Return impressorastatus
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try
    End Function

#Region "Metodos de programação da impressora, não utilizado"
    ''' <summary>
    ''' Pairs the bank number with its coordinate string and sends both to the include-or-change
    ''' call. The raw result is logged before it is mapped, and an exception returns 2.
    ''' </summary>
    Private Function ProgramaBanco(ByVal NumeroBanco As String) As Integer
        Try
            ' The bank number reaches RetornaCoordenadas unchanged, so it must match that method's
            ' keys as exact text.
            Dim coordenadas As String = RetornaCoordenadas(NumeroBanco)
            Dim impressorastatus As Integer = Bematech_DP_IncluiAlteraBanco(NumeroBanco, coordenadas)
            FuncoesAuxiliares.gravaLog("BematechDP20.ProgramaBanco", NumeroBanco, CStr(impressorastatus), "-", True, LogType.Information)
            Return Fendatra_TrataRetorno(impressorastatus)
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 whether the currency call succeeds, fails or throws, because the DLL result is
    ''' never read.
    ''' </summary>
    Private Function ProgramaImpressora() As Integer
        'Metodo que pre-programa a moeda na impressora.
        Try
            Bematech_DP_ProgramaMoeda("Real", "Reais")
        Catch
            'não deu certo
        End Try

        Return 1    'seta atribuição para sucesso
    End Function

#End Region

    ''' <summary>
    ''' Looks up a comma-separated coordinate string by the exact bank-number text. A zero-padded
    ''' value such as "001" does not match "1" and falls through to Case Else.
    ''' </summary>
    Private Function RetornaCoordenadas(ByVal NumeroBanco As String) As String
        'Coordenadas conforme modelo
        'número banco, localização
        Try
            Select Case NumeroBanco
                Case "1"
                    Return "2,4,7,9,11,92,23,10,12,62,21,29,55"
                Case "3"
                    Return "1,4,6,8,11,90,21,9,11,62,23,28,56"
                Case "4"
                    Return "2,5,8,10,12,93,22,9,11,62,21,28,56"
                Case "6"
                    Return "2,5,7,9,12,97,23,8,11,62,14,23,56"
                Case "8"
                    Return "3,5,8,10,12,97,30,10,13,62,21,30,55"
                Case "21"
                    Return "2,6,8,10,12,93,25,8,10,62,20,28,55"
                Case "22"
                    Return "2,5,7,9,12,93,20,8,10,62,19,25,56"
                Case "24"
                    Return "1,4,6,8,11,92,20,9,11,62,19,27,56"
                Case "27"
                    Return "1,4,7,9,11,93,25,10,12,62,16,30,55"
                Case "28"
                    Return "1,4,7,9,11,99,19,9,11,62,20,28,55"
                Case "29"
                    Return "1,5,7,9,12,96,25,8,10,62,23,30,55"
                Case "31"
                    Return "1,4,7,9,11,96,26,10,10,62,14,24,53"
                Case "32"
                    Return "2,4,6,8,11,97,27,9,10,62,14,22,55"
                Case "33"
                    Return "2,5,7,10,12,89,30,9,12,62,17,25,55"
                Case "34"
                    Return "1,4,6,8,10,90,27,10,10,62,16,32,55"
                Case "35"
                    Return "2,5,7,9,12,100,20,9,12,62,23,31,56"
                Case "36"
                    Return "2,5,7,9,11,99,24,9,11,62,21,28,56"
                Case "37"
                    Return "2,5,7,9,11,99,21,8,11,62,22,29,56"
                Case "38"
                    Return "2,6,9,11,13,97,23,8,10,62,22,31,56"
                Case "39"
                    Return "1,4,6,8,10,90,37,7,10,62,16,31,54"
                Case "41"
                    Return "3,6,8,11,13,97,22,8,10,62,25,36,56"
                Case "47"
                    Return "1,4,6,9,11,93,21,10,11,62,18,25,56"
                Case "48"
                    Return "2,4,7,9,12,95,25,8,10,62,11,24,52"
                Case "59"
                    Return "1,4,6,8,10,91,28,9,11,62,26,34,56"
                Case "70"
                    Return "2,5,7,9,11,95,18,8,11,62,19,27,56"
                Case "104"
                    Return "2,5,7,9,12,96,35,8,10,62,24,33,56"
                Case "106"
                    Return "2,6,8,10,12,93,25,9,11,62,23,30,55"
                Case "151"
                    Return "1,4,6,9,11,95,19,8,10,62,18,27,55"
                Case "153"
                    Return "1,4,7,9,12,92,22,9,11,62,22,30,56"
                Case "168"
                    Return "2,5,7,10,12,94,18,8,11,62,25,32,55"
                Case "200"
                    Return "1,4,6,9,11,93,19,8,11,62,18,27,55"
                Case "201"
                    Return "1,4,6,8,10,93,24,8,10,62,18,26,55"
                Case "206"
                    Return "1,5,7,9,12,97,27,8,12,62,24,31,56"
                Case "207"
                    Return "2,5,7,10,12,91,17,8,11,62,19,27,55"
                Case "211"
                    Return "3,6,8,11,13,89,24,8,11,62,23,31,55"
                Case "215"
                    Return "2,4,7,9,12,96,19,9,11,62,22,29,55"
                Case "220"
                    Return "2,4,7,9,11,97,22,9,11,62,20,28,55"
                Case "230"
                    Return "2,4,7,9,12,91,25,9,11,62,25,33,55"
                Case "231"
                    Return "2,5,7,9,11,93,25,8,11,62,24,33,56"
                Case "237"
                    Return "2,5,8,10,13,93,20,10,10,62,16,24,55"
                Case "244"
                    Return "3,5,8,10,12,89,27,9,10,62,20,28,55"
                Case "254"
                    Return "1,4,7,10,13,92,22,10,11,62,24,31,55"
                Case "275"
                    Return "3,7,9,11,13,92,20,8,10,62,17,27,52"
                Case "282"
                    Return "2,5,7,9,12,97,25,9,11,62,21,29,55"
                Case "291"
                    Return "2,5,7,9,11,93,25,8,11,62,18,24,55"
                Case "294"
                    Return "2,4,6,9,11,91,18,8,11,62,25,31,55"
                Case "302"
                    Return "2,5,7,9,12,92,20,9,11,62,18,26,55"
                Case "308"
                    Return "2,5,7,9,11,98,24,10,12,62,18,25,56"
                Case "320"
                    Return "2,4,7,9,12,95,19,8,10,62,19,26,56"
                Case "334"
                    Return "2,5,7,9,11,95,19,9,10,62,25,32,55"
                Case "341"
                    Return "2,5,8,11,14,95,21,9,11,62,21,32,56"
                Case "346"
                    Return "2,4,7,9,11,95,25,9,11,62,25,32,55"
                Case "347"
                    Return "2,5,8,10,13,94,28,8,10,62,18,26,56"
                Case "351"
                    Return "1,4,6,9,11,93,27,9,11,62,26,33,56"
                Case "353"
                    Return "2,4,6,9,11,93,20,9,11,62,24,33,55"
                Case "356"
                    Return "1,4,6,9,11,93,24,9,10,62,16,24,55"
                Case "369"
                    Return "2,5,7,9,11,88,20,8,11,62,22,30,55"
                Case "370"
                    Return "1,4,6,9,11,93,19,9,11,62,18,25,55"
                Case "372"
                    Return "2,5,7,10,12,92,20,9,10,62,17,24,55"
                Case "376"
                    Return "2,5,7,9,11,95,20,9,10,62,25,33,56"
                Case "388"
                    Return "2,5,8,10,13,87,22,9,12,62,19,27,56"
                Case "389"
                    Return "2,6,8,11,13,93,19,10,11,62,24,33,56"
                Case "392"
                    Return "2,4,6,10,12,90,25,9,11,62,25,33,56"
                Case "394"
                    Return "1,4,6,8,12,92,18,9,11,62,22,30,55"
                Case "399"
                    Return "1,4,6,9,11,95,25,8,10,62,23,32,56"
                Case "409"
                    Return "2,5,7,10,12,93,25,9,12,62,21,30,55"
                Case "415"
                    Return "3,6,9,11,13,95,25,10,12,62,21,29,56"
                Case "420"
                    Return "2,5,7,9,12,95,21,9,10,62,21,29,56"
                Case "422"
                    Return "3,5,7,10,12,99,30,12,13,62,23,33,56"
                Case "424"
                    Return "1,5,8,10,12,97,25,8,10,62,13,24,55"
                Case "434"
                    Return "2,5,8,10,12,97,21,9,11,62,21,29,56"
                Case "453"
                    Return "3,6,9,11,13,95,25,9,11,62,22,31,56"
                Case "456"
                    Return "2,5,7,9,11,89,24,10,11,62,18,25,55"
                Case "464"
                    Return "2,5,8,10,12,92,29,9,11,62,27,33,56"
                Case "472"
                    Return "2,5,8,9,13,94,25,9,11,62,21,28,55"
                Case "477"
                    Return "3,6,8,10,13,96,21,8,11,62,23,32,56"
                Case "479"
                    Return "2,5,7,9,11,94,20,8,11,62,21,28,55"
                Case "483"
                    Return "2,4,6,8,10,93,21,9,11,62,18,25,55"
                Case "487"
                    Return "2,5,7,10,12,99,30,9,11,62,19,27,56"
                Case "494"
                    Return "2,5,7,9,12,92,22,9,11,62,21,28,55"
                Case "601"
                    Return "1,2,3,4,5,1,1,1,1,62,32,36,60"
                Case "602"
                    Return "2,4,6,9,12,97,23,8,9,62,18,27,50"
                Case "603"
                    Return "3,7,9,12,16,93,18,6,8,62,22,31,56"
                Case "607"
                    Return "2,4,7,9,11,92,22,8,11,62,24,31,56"
                Case "610"
                    Return "1,5,7,9,11,96,28,8,11,62,24,33,55"
                Case "630"
                    Return "1,5,7,9,12,90,18,8,11,62,18,27,55"
                Case "718"
                    Return "1,5,7,9,12,92,20,9,11,62,19,28,55"

                ' These keys are matched as text like the others. Their strings keep leading zeros
                ' because the value is passed on as text without parsing.
                Case "995"
                    Return "20,03,05,08,09,85,23,08,09,76,01,05,09"
                Case "996"
                    Return "16,03,05,08,01,102,23,08,09,101,01,05,09"
                Case "997"
                    Return "15,03,05,08,03,100,23,08,09,99,01,05,09"

                Case "998"
                    Return "18,12,15,08,21,32,55,55,09,35,01,05,09"

                Case "999"
                    Return "18,03,05,08,08,86,23,08,09,76,01,05,09"

                ' Any number not listed gets this default list instead of an error, so an unknown
                ' bank number is not reported to the caller.
                Case Else
                    Return "01,05,07,10,13,92,17,09,11,50,31,40,65"

            End Select
        Catch
            Return ""
        End Try

    End Function

End Class
End Namespace
