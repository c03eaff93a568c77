Imports Fendatra.ERP.ENF

''' <summary>
''' Exercises the ImpressorasNaoFiscais wrapper end to end and checks what the stub devices wrote to
''' their journal files. Each test first gets a fresh folder from Journal.NovaPasta. It then opens a
''' session through Abre and runs printer commands. It calls FinalizaComunicacao before reading the
''' journal back by device name. The model code passed to inicializa selects the driver, and the
''' data rows pair each code with the log that driver writes and the return codes expected from it.
''' </summary>
Public Class ImpressorasNaoFiscaisTests

    ''' <summary>
    ''' Fails the test right away unless IniciaComunicacao returns 0, so every caller starts from an
    ''' open session.
    ''' </summary>
    Private Shared Function Abre(modelo As String) As ImpressorasNaoFiscais
        Dim enf As New ImpressorasNaoFiscais()
        enf.inicializa(modelo, "False")
        Assert.Equal(0, enf.IniciaComunicacao("COM1"))
        Return enf
    End Function

    ' Bematech (MP2032), Daruma (DUAL) and Sweda (SI300): port, status, text with tags.
    <Theory>
    <InlineData("1", "MP2032", 24, "<ESC>ETotal<ESC>F")>
    <InlineData("4", "DarumaDUAL", 1, "<ESC>ETotal<ESC>F")>
    <InlineData("8", "SI300", 1, "<c><b>Total</b>")>
    Public Sub ImprimeTexto_ComTags(modelo As String, dispositivo As String, status As Integer, primeiraLinha As String)
        ' Runs before Abre so the journal folder is already set when the driver starts writing.
        Dim pasta = Journal.NovaPasta()
        Dim enf = Abre(modelo)
        ' The expected status differs by driver, as the data rows show: 24 for MP2032 and 1 for
        ' the others.
        Assert.Equal(status, enf.VerificaImpressoraLigada())
        Assert.Equal(0, enf.Fendatra_ImprimeTexto("<b>Total</b><br/>Obrigado"))
        enf.FinalizaComunicacao()
        Dim impresso = Journal.Linhas(pasta, dispositivo)
        Assert.Contains(primeiraLinha, impresso)
        Assert.Contains(impresso, Function(l) l.StartsWith("Obrigado"))
    End Sub

    ' Each driver maps the DLL's 1 to 0 (OK). Under Mono the MP2032 drawer command (its byte 8C)
    ' comes back from the marshaller as a partial byte sequence, and that exception gives 1.
    <Theory>
    <InlineData("2", "MP2032", 0, 0, 1)>
    <InlineData("5", "DarumaDUAL", 0, 0, 0)>
    <InlineData("9", "SI300", 0, 0, 0)>
    Public Sub QrCodeCorteEGaveta(modelo As String, dispositivo As String, qr As Integer, corte As Integer, gaveta As Integer)
        Dim pasta = Journal.NovaPasta()
        Dim enf = Abre(modelo)
        Assert.Equal(qr, enf.Fendatra_ImprimeQrCode("https://fendatra/nfce?p=1", "4"))
        Assert.Equal(corte, enf.Fendatra_AcionaGuilhotina())
        Assert.Equal(gaveta, enf.AbreGaveta())
        enf.FinalizaComunicacao()
        Dim impresso = Journal.Texto(pasta, dispositivo)
        Assert.Contains("[QRCODE https://fendatra/nfce?p=1", impresso)
        Assert.Contains("CORTE", impresso)
        Assert.Contains("[GAVETA ABERTA]", impresso)
    End Sub

    ' The ENF Bematech driver turns the text tags into ESC codes and drops layout tags.
    <Theory>
    <InlineData("<b>x</b>", "<ESC>Ex<ESC>F")>
    <InlineData("<div><table><tr><td>x</td></tr></table></div>", "x")>
    <InlineData("Forma de pagamento", "<ESC>EForma de pagamento<ESC>F")>
    Public Sub ImprimeTexto_TraduzTags(texto As String, esperado As String)
        Dim pasta = Journal.NovaPasta()
        Dim enf = Abre("3")
        enf.Fendatra_ImprimeTexto(texto)
        enf.FinalizaComunicacao()
        ' Skip(1) ignores the first journal line, so only the line produced by the text is
        ' compared.
        Assert.Equal({esperado}, Journal.Linhas(pasta, "MP2032").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub ImprimeTexto_QuebraEm48Colunas()
        Dim pasta = Journal.NovaPasta()
        Dim enf = Abre("1")
        enf.Fendatra_ImprimeTexto(New String("a"c, 40) & " " & New String("b"c, 20))
        enf.FinalizaComunicacao()
        ' The input is 40 a's plus a space plus 20 b's, which is 61 characters and more than 48.
        ' The break comes after the space, and the space stays at the end of the first line.
        Assert.Equal({New String("a"c, 40) & " ", New String("b"c, 20)}, Journal.Linhas(pasta, "MP2032").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub ModeloDesconhecido_Fracassa()
        Dim enf As New ImpressorasNaoFiscais()
        enf.inicializa("10", "False")
        ' Model "10" matches no driver, so both opening the port and printing return 1.
        Assert.Equal(1, enf.IniciaComunicacao("COM1"))
        Assert.Equal(1, enf.Fendatra_ImprimeTexto("x"))
    End Sub

End Class
