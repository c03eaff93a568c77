' Drives a cheque printer over an RS-232 port: each print call prepares its text, opens the port
' by number, writes once and closes it. Cheque fields are each prefixed by ESC and a distinct
' byte, cut to a fixed length and ended with a carriage return, and a final ESC pair closes the
' command. A failed port open maps to result 2, success to 0.
Imports Fendatra.ERP.ImpressorasCheque

Namespace ImpressorasCheque.Impressoras
Public Class Sotomaq_SS_100
    Implements IImpressoraCheque
    Dim PortaCom As New Rs232
    Dim PortaNum As Integer
    Public Sub New(ByVal Porta As String)
        ' Takes the number from a name like "COM2", giving 2; CInt throws if anything but digits
        ' remains, so a bad port name fails at construction.
        PortaNum = CInt(Replace(Porta, "COM", ""))
    End Sub
    ''' <summary>
    ''' Parses and formats with the pt-BR culture. Example: "1234.5" becomes "1234,5", is parsed
    ''' as 1234.5, formats as "1.234,50" and returns "1234,50".
    ''' </summary>
    Private Function FormataMonetario(ByVal Valor As String, ByVal CasasDecimais As Integer) As String
        'Passa para padrão universal e formata para moeda
        Dim CulturaBR As New System.Globalization.CultureInfo("pt-BR")
        Return Double.Parse(Valor.Replace(".", ","), System.Globalization.NumberStyles.Any, CulturaBR).ToString("N" & CasasDecimais, CulturaBR).Replace(".", "")
    End Function

    ''' <summary>
    ''' Maps a raw status to the interface's result: 0 stays 0, 2 stays 2, 999 becomes -2, anything
    ''' else becomes 1.
    ''' </summary>
    Public Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressoraCheque.Fendatra_TrataRetorno
        Select Case fRetorno
            Case 0
                Fendatra_TrataRetorno = 0
            Case 999
                Fendatra_TrataRetorno = -2
            Case 2
                Fendatra_TrataRetorno = 2
            Case Else
                Fendatra_TrataRetorno = 1
        End Select
    End Function
    Public Function Fendatra_ImprimeCheque(ByVal NumeroBanco As String, ByVal ValorCheque As String, ByVal Favorecido As String, ByVal Cidade As String, ByVal DataCheque As String) As Integer Implements IImpressoraCheque.Fendatra_ImprimeCheque
        Favorecido = Chr(27) & Chr(160) & FuncoesAuxiliares.Acentuacao(Mid(Favorecido, 1, 62)) & vbCr
        Cidade = Chr(27) & Chr(161) & FuncoesAuxiliares.Acentuacao(Mid(Cidade, 1, 21)) & vbCr
        NumeroBanco = Chr(27) & Chr(162) & Mid(NumeroBanco, 1, 3) & vbCr
        ' The value goes through FormataMonetario before truncation, so "1234.5" is sent as
        ' "1234,50"; Mid keeps at most 16 characters.
        ValorCheque = Chr(27) & Chr(163) & Mid(FormataMonetario(ValorCheque, 2), 1, 16) & vbCr
        DataCheque = Chr(27) & Chr(164) & Mid(DataCheque, 1, 10) & vbCr

        Dim Comando As String = Favorecido &
                          Cidade &
                          NumeroBanco &
                          ValorCheque &
                          DataCheque &
                          Chr(27) & Chr(176)

        ' Only Open is guarded; exceptions from Write or Close propagate to the caller.
        Try
            PortaCom.Open(PortaNum, 9600, 8, Rs232.DataParity.Parity_None, Rs232.DataStopBit.StopBit_1, 4096)
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try
        PortaCom.Write(Comando)
        PortaCom.Close()
        Return Fendatra_TrataRetorno(0)
    End Function

    ''' <summary>
    ''' Sends Texto after 15 line feeds, left-padded with spaces to end at column 80, e.g. a
    ''' 30-character text gets 50 spaces, while 80 or more characters get none.
    ''' </summary>
    Function Fendatra_ImprimeTextoNaoFormatado(ByVal Texto As String) As Integer Implements IImpressoraCheque.Fendatra_ImprimeTextoNaoFormatado
        'abre a porta completamente desformatada
        Try
            PortaCom.Open(PortaNum, 9600, 8, Rs232.DataParity.Parity_None, Rs232.DataStopBit.StopBit_1, 4096)
        Catch ex As Exception
            Return Fendatra_TrataRetorno(2)
        End Try

        'retorna o texto acentuado
        Texto = FuncoesAuxiliares.Acentuacao(Texto)
        'posiciona o texto no meio do cheque
        Texto = vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & New String(" "c, Math.Max(0, 80 - Texto.Length)) & Texto
        'imprime
        PortaCom.Write(Texto)
        'fecha a porta de comunicação
        PortaCom.Close()

        Return Fendatra_TrataRetorno(0)

    End Function
End Class
End Namespace
