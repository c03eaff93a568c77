Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Fendatra.ERP.ImpressorasCheque
Imports Fendatra.ERP.ImpressorasCheque.Impressoras

Public Class ImpressorasDeChequeTests

    <Fact>
    Public Sub BematechDP20_ImprimeCheque()
        Dim pasta = Journal.NovaPasta()
        Dim cheque As New ImpressorasDeCheque()
        ' Model "2" is the code these tests pair with the DP20, and inicializa comes before any
        ' print job on the facade.
        cheque.inicializa("2", "COM1")
        ' The value "1234.5" must print as 1234,50, with a comma and two decimals. The city loses
        ' its accent and the date loses its slashes. 0 is the success code.
        Assert.Equal(0, cheque.ImprimeCheque("001", "1234.5", "Fulano de Tal", "São Paulo", "15/12/2026"))
        Assert.Contains("CHEQUE BANCO 001 VALOR 1234,50 FAVORECIDO Fulano de Tal CIDADE Sao Paulo DATA 15122026", Journal.Linhas(pasta, "BEMADP32"))
        ' The last journal line shows the port being closed once the job ends.
        Assert.Equal("[PORTA FECHADA]", Journal.Linhas(pasta, "BEMADP32").Last())
    End Sub

    ' 003 prints on the DP20 without inicializa, so on a thread with any culture.
    <Fact>
    Public Sub BematechDP20_ValorDoChequeEmQualquerCultura()
        Dim pasta = Journal.NovaPasta()
        ' The current culture is saved so the Finally block can put it back even when the
        ' assertion throws, which leaves later tests on this thread unaffected.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Try
            ' Calling the printer class directly skips inicializa, so only the invariant culture
            ' set above governs number formatting here.
            Assert.Equal(0, New BematechDP20("COM1").Fendatra_ImprimeCheque("001", "1234.5", "Fulano", "Recife", "15/12/2026"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
        ' The invariant culture uses a point as its decimal separator, yet the value still prints
        ' with a comma.
        Assert.Contains(Journal.Linhas(pasta, "BEMADP32"), Function(l) l.Contains(" VALOR 1234,50 "))
    End Sub

    <Fact>
    Public Sub BematechDP20_ImprimeTextoAlinhadoA80Colunas()
        Dim pasta = Journal.NovaPasta()
        Dim cheque As New ImpressorasDeCheque()
        cheque.inicializa("2", "COM1")
        Assert.Equal(0, cheque.ImprimeTextoNaoFormatado("Pague-se"))
        ' The 8-character text is right-aligned in 80 columns: 72 spaces, then the text.
        Assert.Contains(New String(" "c, 72) & "Pague-se", Journal.Linhas(pasta, "BEMADP32"))
        ' 81 characters exceed the 80 columns, so the job returns 2 instead of printing.
        Assert.Equal(2, cheque.ImprimeTextoNaoFormatado(New String("x"c, 81)))
    End Sub

    <Theory>
    <InlineData(0, 0)>
    <InlineData(2, 2)>
    <InlineData(999, -2)>
    <InlineData(1, 1)>
    Public Sub TrataRetorno_MapeiaCodigos(codigo As Integer, esperado As Integer)
        ' TrataRetorno keeps 0, 1 and 2 and turns 999 into -2, the same way on both printer
        ' classes.
        Assert.Equal(esperado, New BematechDP20("COM1").Fendatra_TrataRetorno(codigo))
        Assert.Equal(esperado, New Sotomaq_SS_100("COM1").Fendatra_TrataRetorno(codigo))
    End Sub

    ' The Sotomaq SS-100 prints what reaches COM n; Rs232 opens "COMn", which Mono opens as a
    ' file in the working directory: a link there to one side of a socat pseudo-terminal pair,
    ' whose other side socat copies into a file.
    Private Shared Function Sotomaq(porta As String, acao As Func(Of ImpressorasDeCheque, Integer), ByRef recebido As String) As Integer
        ' The link is created in the working directory under the port's own name, so inicializa
        ' with that name reaches the pseudo-terminal.
        Dim link As String = Path.Combine(Environment.CurrentDirectory, porta)
        ' GetTempFileName creates an empty file, and socat writes the captured bytes into it.
        Dim saida As String = Path.GetTempFileName()
        ' A link left by an earlier run is removed first, so the wait below only ends when this
        ' socat has made its own.
        File.Delete(link)
        Using socat = Process.Start(New ProcessStartInfo("socat", "-u pty,raw,echo=0,link=" & link & " CREATE:" & saida) With {.UseShellExecute = False})
            Dim espera = Stopwatch.StartNew()
            ' Polls every 50 ms for up to 5 seconds; after that the job runs whether or not the
            ' link exists.
            While Not File.Exists(link) AndAlso espera.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(50)
            End While
            Dim cheque As New ImpressorasDeCheque()
            ' Model "1" selects the Sotomaq driver on the given port.
            cheque.inicializa("1", porta)
            Dim retorno = acao(cheque)
            Dim tamanho As Long = -1
            espera.Restart()
            ' Waits until a nonzero size repeats across one 200 ms pause, or until 3 seconds pass.
            ' Sizes 0, 40, 55, 55 stop the loop at the second 55.
            While espera.ElapsedMilliseconds < 3000 AndAlso (tamanho <= 0 OrElse tamanho <> New FileInfo(saida).Length)
                tamanho = New FileInfo(saida).Length
                Threading.Thread.Sleep(200)
            End While
            ' socat is killed and awaited before the file is read, so no further bytes arrive
            ' after reading.
            socat.Kill()
            socat.WaitForExit()
            recebido = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(saida))
            File.Delete(saida)
            Return retorno
        End Using
    End Function

    <Fact>
    Public Sub Sotomaq_ImprimeChequePelaSerial()
        Dim recebido As String = Nothing
        ' The value "50.1" travels as 50,10.
        Assert.Equal(0, Sotomaq("COM7", Function(c) c.ImprimeCheque("237", "50.1", "Beltrano", "Curitiba", "01/02/2026"), recebido))
        Dim esc = Chr(27)
        ' Fields go out in the order payee, city, bank, value, date. Each follows ESC and its own
        ' code character and ends with CR, and a closing ESC sequence comes last.
        Assert.Equal(esc & ChrW(160) & "Beltrano" & vbCr & esc & ChrW(161) & "Curitiba" & vbCr & esc & ChrW(162) & "237" & vbCr &
                     esc & ChrW(163) & "50,10" & vbCr & esc & ChrW(164) & "01/02/2026" & vbCr & esc & ChrW(176), recebido)
    End Sub

    <Fact>
    Public Sub Sotomaq_ImprimeTextoPelaSerial()
        Dim recebido As String = Nothing
        Assert.Equal(0, Sotomaq("COM8", Function(c) c.ImprimeTextoNaoFormatado("Ação"), recebido))
        ' Fifteen line feeds come first, then "Ação" without accents, right-aligned in 80 columns:
        ' 76 spaces plus 4 letters.
        Assert.Equal(New String(vbLf(0), 15) & New String(" "c, 76) & "Acao", recebido)
    End Sub

    <Fact>
    Public Sub Sotomaq_PortaInexistente_Retorna2()
        Dim cheque As New ImpressorasDeCheque()
        ' No link named COM99 exists in the working directory, so opening the port fails.
        cheque.inicializa("1", "COM99")
        ' A port that cannot be opened yields 2.
        Assert.Equal(2, cheque.ImprimeCheque("237", "1", "x", "y", "01/01/2026"))
    End Sub

End Class
