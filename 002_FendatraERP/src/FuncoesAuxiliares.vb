' Shared helpers for padding and accent stripping, keyed text files, an HTML log, cash
' calculations and splitting text into printer-width lines. In a keyed file, each line's key is
' its first field before the delimiter: retornaValorDoParametro reads a value, atualizaArquivo
' replaces or appends a line, apagaLinhasArquivo drops lines and recuperaParametros lists the
' keys. For logging, the reflection overload of gravaLog builds a name=[value] list and calls the
' string overload. That overload trims the log through apagaLinhasLog and then appends through
' gravaLinhasEmArquivo. Most file routines catch their own exceptions and show a message box, so
' callers see an empty result or an unchanged file rather than an error.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' Every member is Shared and the class keeps no state of its own, so calls can be made in any
''' order without creating an instance.
''' </summary>
Friend Class FuncoesAuxiliares

    ''' <summary>
    ''' Picks the printer model for QuebrarTextoNaoFiscal, which only treats value 3 differently by
    ''' using its own line-break marker.
    ''' </summary>
    Public Enum ImpressoraNaoFiscalUtilizada
        Bematech = 1
        Daruma = 2
        Sweda = 3
    End Enum

    ''' <summary>
    ''' Trims valor and left-pads it with zeros up to largura, so "  42" with largura 5 becomes
    ''' "00042". A trimmed value already at or over largura is returned unchanged, never cut.
    ''' </summary>
    Public Shared Function strZero(ByVal valor As String, ByVal largura As Integer) As String

        Dim strv As String

        strv = Trim(valor)

        If Len(strv) < largura Then
            strv = New String("0", largura - Len(strv)) + strv
        End If
        Return strv

    End Function

    ''' <summary>
    ''' Returns the second field of the first line whose first field equals Parametro exactly, with
    ''' case counting. It returns "" when the file is missing, the key is absent or reading fails. A
    ''' matching line with no delimiter raises an exception that is shown in a message box, and the
    ''' result stays "".
    ''' </summary>
    Public Shared Function retornaValorDoParametro(ByVal arquivo As String, ByVal Parametro As String, ByVal delimitador As String) As String
        'O parâmetro arquivo deve estar no formato Texto Delimitado
        Dim texto As String
        Dim token() As String

        ' The function's return variable starts empty so every early exit and caught error yields
        ' "".
        retornaValorDoParametro = ""

        If System.IO.File.Exists(arquivo) Then
            Try

                ' The file is read with code page 1252, not the reader's default, so accented
                ' single-byte text in the file is decoded as that code page.
                Using sR As System.IO.StreamReader = New System.IO.StreamReader(arquivo, Encoding.GetEncoding(1252))
                texto = sR.ReadLine()

                Do Until IsNothing(texto)
                    token = texto.Split(delimitador)
                    If token(0) = Parametro Then
                        retornaValorDoParametro = token(1)
                        ' Only the first matching line counts; later duplicates of the same key
                        ' are never reached.
                        Exit Do
                    End If
                    texto = sR.ReadLine()
                Loop
                sR.Close()
                End Using
            Catch e As Exception
                MsgBox("Erro: " & e.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Writes each non-blank line of strLinhas to Caminho. ModoAbertura "c" appends, and any other
    ''' value overwrites the file. Caminho must contain a backslash, because the folder part is cut
    ''' at the last one; without it Substring receives -1 and the error is shown in a message box.
    ''' </summary>
    Public Shared Sub gravaLinhasEmArquivo(ByVal Caminho As String, ByVal ModoAbertura As String, ByVal strLinhas As String)
        Dim i As Integer
        Dim linhas() As String

        Try

            'Cria o diretório caso ele não exista
            Dim caminhoAplicacao As String = Caminho.Substring(0, Caminho.LastIndexOf("\"))

            ' The folder is created first because StreamWriter cannot create missing directories.
            If Directory.Exists(caminhoAplicacao) = False Then
                Directory.CreateDirectory(caminhoAplicacao)
            End If

            Dim SW As System.IO.StreamWriter

            If ModoAbertura = "c" Then
                SW = New System.IO.StreamWriter(Caminho, True)
            Else
                SW = New System.IO.StreamWriter(Caminho)
            End If

            ' Lines are split on LF only, so "a" & vbLf & "" & vbLf & "b" writes "a" and "b" as
            ' two lines, and the empty middle entry is skipped by the Trim check below.
            linhas = Split(strLinhas, Microsoft.VisualBasic.vbLf)
            For i = LBound(linhas) To UBound(linhas)
                If Trim(linhas(i)) <> "" Then
                    SW.WriteLine(linhas(i))
                End If
            Next

            SW.Close()
        Catch e As Exception
            MsgBox("Erro ao gravar linhas em arquivo: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites a keyed file so that every line whose key prefix (text up to and including the
    ''' first delimiter) equals that of StrConteudo is replaced by StrConteudo. If none matched,
    ''' StrConteudo is appended at the end. With delimiter "=", the line "PORTA=COM1" and
    ''' StrConteudo "PORTA=COM2" both give "PORTA=", so the line is replaced. Nothing happens when
    ''' the file does not exist.
    ''' </summary>
    Public Shared Function atualizaArquivo(ByVal Caminho As String, ByVal StrConteudo As String, ByVal delimitador As String) As Integer
        'O parâmetro arquivo deve estar no formato Texto Delimitado
        Dim texto As String
        Dim gravado As Boolean
        Dim novo_arquivo As String
        Dim linha1, linha2 As String

        gravado = False

        If System.IO.File.Exists(Caminho) Then

            ' The new content goes to temp.txt in the same folder as Caminho. A path without a
            ' backslash makes InStrRev return 0, so temp.txt is created relative to the current
            ' directory.
            novo_arquivo = Left(Caminho, InStrRev(Caminho, "\")) & "temp.txt"


            Try
                ' The new file keeps the encoding found for the original; when detection fails,
                ' code page 1252 is used.
                Dim codificacao As Encoding = CodificacaoArquivo(Caminho)

                If IsNothing(codificacao) Then
                    codificacao = Encoding.GetEncoding(1252)
                End If

                Dim sr As StreamReader = New StreamReader(Caminho, codificacao)
                Dim sw As StreamWriter = New StreamWriter(novo_arquivo, False, codificacao)
                texto = sr.ReadLine()
                Do Until IsNothing(texto)
                    ' When a line has no delimiter, InStr gives 0 and Mid returns "". Such lines
                    ' therefore match a StrConteudo that also lacks the delimiter.
                    linha1 = Mid(texto, 1, InStr(texto, delimitador))
                    linha2 = Mid(StrConteudo, 1, InStr(StrConteudo, delimitador))
                    If linha1 = linha2 Then
                        sw.WriteLine(StrConteudo)
                        gravado = True
                    Else
                        sw.WriteLine(texto)
                    End If
                    texto = sr.ReadLine()
                Loop

                If gravado = False Then
                    sw.WriteLine(StrConteudo)
                End If

                ' Both streams must be closed before Kill and Rename, since open handles on either
                ' file would make the delete or the rename fail.
                sw.Close()
                sr.Close()
                Kill(Caminho)
                Rename(novo_arquivo, Caminho)
            Catch e As Exception
                MsgBox("Erro: " & e.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes the file only if it exists, so a missing path is not an error.
    ''' </summary>
    Public Shared Sub apagaArquivo(ByVal Caminho As String)
        If System.IO.File.Exists(Caminho) Then
            System.IO.File.Delete(Caminho)
        End If
    End Sub

    ''' <summary>
    ''' Keeps at most casas_decimais characters after the first comma and converts the rest with
    ''' CDbl, which follows the current culture. For example, "12,3456" with 2 finds the comma at 3
    ''' and converts "12,34". A string without a comma is converted whole.
    ''' </summary>
    Public Shared Function truncar(ByVal strValor As String, ByVal casas_decimais As Integer) As Double
        Dim pos_virgula As Integer
        Dim strdouble As String
        Dim numero As Double

        pos_virgula = InStr(strValor, ",")

        If pos_virgula > 0 Then
            strdouble = Mid(strValor, 1, pos_virgula + casas_decimais)
            numero = CDbl(strdouble)
            truncar = numero
        Else
            truncar = CDbl(strValor)
        End If
    End Function


    ''' <summary>
    ''' Appends one HTML table row holding the current time, the function name, the parameters, the
    ''' result and the notes. Nothing happens when grava is False. Exception rows get a red
    ''' background, Warning rows a yellow one, and every other LogType gets no style.
    ''' </summary>
    Public Shared Sub gravaLog(ByVal NomeFunc As String, ByVal Parametros As String, ByVal Retorno As String, ByVal Outros As String, ByVal grava As Boolean, Optional ByVal tipoLog As LogType = LogType.Information)
        Dim strCaminho As String
        Dim str_temp As String
        Dim strEstilos As String

        If Not grava Then
            Exit Sub
        End If
        ' Every log row from both overloads goes to this single fixed file.
        strCaminho = "C:\fendatra\ImpressorasDLL.log"

        ' Define o estilo de exibição das informações no log
        Select Case tipoLog
            Case Fendatra.ERP.LogType.Exception
                strEstilos = " style=""background-color: red"""
            Case Fendatra.ERP.LogType.Warning
                strEstilos = " style=""background-color: yellow"""
            Case Else
                strEstilos = String.Empty
        End Select

        str_temp = "<tr" & strEstilos & ">"
        ' Now is converted with the current culture's date format, so the time cell's layout
        ' depends on the machine settings.
        str_temp = str_temp & "<td>" & Now & "</td>"
        str_temp = str_temp & "<td>" & NomeFunc & "</td>"
        str_temp = str_temp & "<td>" & Parametros & "</td>"
        str_temp = str_temp & "<td>" & Retorno & "</td>"
        str_temp = str_temp & "<td>" & Outros & "</td>"
        str_temp = str_temp & "</tr>"

        'Inclusão das funções de limpeza do log para minimizar erros de estouro de espaço em disco.
        apagaLinhasLog(strCaminho)
        ' Mode "c" makes gravaLinhasEmArquivo append. Trimming runs first on every call, so the
        ' size check happens before each new row.
        gravaLinhasEmArquivo(strCaminho, "c", str_temp)
    End Sub

    ''' <summary>
    ''' Logs a call by pairing each declared parameter name of metodo with the value at the same
    ''' position in params. For a method (a, b) called with params {"1"}, the text is "a=[1], b=[{O
    ''' valor do parâmetro não foi passado para o método GravaLog}]". Extra values in params are
    ''' ignored, and a method without parameters is logged as "-". A Nothing metodo or a False grava
    ''' writes nothing.
    ''' </summary>
    Public Shared Sub gravaLog(ByVal grava As Boolean, ByVal metodo As Reflection.MethodBase, ByVal retorno As String, ByVal observacao As String, ByVal ParamArray params As String())
        Dim logParams As String
        Dim strSeparador As String

        If Not grava OrElse (metodo Is Nothing) Then
            Exit Sub
        End If

        logParams = String.Empty
        strSeparador = String.Empty
        Try
            Dim parameters As Reflection.ParameterInfo() = metodo.GetParameters()
            If (parameters Is Nothing) OrElse (parameters.Length = 0) Then
                logParams = "-"
            Else
                For i = 0 To parameters.Length - 1

                    logParams = logParams & strSeparador & parameters(i).Name & "=["

                    If (Not params Is Nothing) AndAlso (params.Length > i) Then
                        logParams = logParams & params(i)
                    Else
                        logParams = logParams & "{O valor do parâmetro não foi passado para o método GravaLog}"
                    End If

                    logParams = logParams & "]"
                    strSeparador = ", "
                Next
            End If

            ' Efetua o log
            retorno = CType(IIf(String.IsNullOrEmpty(retorno), "-", retorno), String)
            observacao = CType(IIf(String.IsNullOrEmpty(observacao), "-", observacao), String)
            ' The first argument here is a String, so this calls the table-row overload with its
            ' default Information type.
            gravaLog(metodo.Name, logParams, retorno, observacao, grava)
        Catch ex As Exception
            MsgBox("Erro ao gravar o log: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Trims the log only when it is larger than 30 MB (bytes divided by 1024 twice) and also has
    ''' more than 80000 lines. It then drops the first 80000 lines, which are the oldest because
    ''' rows are only appended. The whole file is loaded into memory for this.
    ''' </summary>
    Private Shared Sub apagaLinhasLog(ByVal strCaminho As String)
        Try
            If Not File.Exists(strCaminho) Then
                Exit Sub 'Não acho interessante gerar uma exception, pois fica dando erro na inicialização
            End If

            Dim arquivoLog As New FileInfo(strCaminho)

            Dim tam As Double = arquivoLog.Length / 1024 / 1024

            If tam <= 30 Then
                Exit Sub
            End If

            Dim linhas As New List(Of String)(File.ReadAllLines(strCaminho))

            If linhas.Count <= 80000 Then
                Exit Sub
            End If

            'Apaga as primeiras 80000 linhas do arquivo de log.
            linhas.RemoveRange(0, 80000)

            'Grava as demais linhas no arquivo, a partir da linha 80001.
            File.WriteAllLines(strCaminho, linhas.ToArray())
        Catch ex As Exception
            MsgBox("Erro em apagaLog: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces accented forms of A, E, I, O and U (acute, grave, circumflex, tilde on A and O,
    ''' diaeresis) and Ç with plain letters, keeping upper and lower case. Other characters pass
    ''' through unchanged. Nothing compares equal to "" in VB, so it is returned as is.
    ''' </summary>
    Public Shared Function Acentuacao(ByVal mExpressao As String) As String
        Dim expressao As String

        expressao = mExpressao

        If expressao <> "" Then
            expressao = Replace(expressao, "Á", "A")
            expressao = Replace(expressao, "À", "A")
            expressao = Replace(expressao, "Â", "A")
            expressao = Replace(expressao, "Ã", "A")
            expressao = Replace(expressao, "Ä", "A")
            expressao = Replace(expressao, "á", "a")
            expressao = Replace(expressao, "à", "a")
            expressao = Replace(expressao, "â", "a")
            expressao = Replace(expressao, "ã", "a")
            expressao = Replace(expressao, "ä", "a")

            expressao = Replace(expressao, "É", "E")
            expressao = Replace(expressao, "È", "E")
            expressao = Replace(expressao, "Ê", "E")
            expressao = Replace(expressao, "Ë", "E")
            expressao = Replace(expressao, "é", "e")
            expressao = Replace(expressao, "è", "e")
            expressao = Replace(expressao, "ê", "e")
            expressao = Replace(expressao, "ë", "e")

            expressao = Replace(expressao, "Í", "I")
            expressao = Replace(expressao, "Ì", "I")
            expressao = Replace(expressao, "Î", "I")
            expressao = Replace(expressao, "Ï", "I")
            expressao = Replace(expressao, "í", "i")
            expressao = Replace(expressao, "ì", "i")
            expressao = Replace(expressao, "î", "i")
            expressao = Replace(expressao, "ï", "i")

            expressao = Replace(expressao, "Ó", "O")
            expressao = Replace(expressao, "Ò", "O")
            expressao = Replace(expressao, "Ô", "O")
            expressao = Replace(expressao, "Õ", "O")
            expressao = Replace(expressao, "Ö", "O")
            expressao = Replace(expressao, "ó", "o")
            expressao = Replace(expressao, "ò", "o")
            expressao = Replace(expressao, "ô", "o")
            expressao = Replace(expressao, "õ", "o")
            expressao = Replace(expressao, "ö", "o")

            expressao = Replace(expressao, "Ú", "U")
            expressao = Replace(expressao, "Ù", "U")
            expressao = Replace(expressao, "Û", "U")
            expressao = Replace(expressao, "Ü", "U")
            expressao = Replace(expressao, "ú", "u")
            expressao = Replace(expressao, "ù", "u")
            expressao = Replace(expressao, "û", "u")
            expressao = Replace(expressao, "ü", "u")

            expressao = Replace(expressao, "Ç", "C")
            expressao = Replace(expressao, "ç", "c")
        End If
        Acentuacao = expressao
    End Function

    ''' <summary>
    ''' Right-pads valor with spaces up to largura, so "AB" with 5 becomes "AB   ". Longer values
    ''' are not cut, nothing is trimmed, and a Nothing valor throws when .Length is read.
    ''' </summary>
    Public Shared Function EspacoDireita(ByVal valor As String, ByVal largura As Integer) As String
        Dim strv As String
        Dim LenStrV As Integer

        strv = valor
        LenStrV = strv.Length
        If LenStrV < largura Then
            strv = strv & New String(" ", largura - LenStrV)
        End If

        Return strv
    End Function

    ''' <summary>
    ''' Joins the first field of every line with ";", with no trailing separator because ";" is
    ''' added only after another line has been read. Lines "A=1" and "B=2" give "A;B", and an empty
    ''' line adds an empty key. The reader uses StreamReader's default encoding rather than code
    ''' page 1252.
    ''' </summary>
    Public Shared Function recuperaParametros(ByVal Caminho As String, ByVal delimitador As String) As String
        'O parâmetro arquivo deve estar no formato Texto Delimitado
        'Recupera do arquivo somente os parâmetros. Os parâmetros serão retornados em uma variável string
        Dim texto As String
        Dim token() As String

        recuperaParametros = ""

        If System.IO.File.Exists(Caminho) Then
            Try

                Dim sR As System.IO.StreamReader = New System.IO.StreamReader(Caminho)
                texto = sR.ReadLine()

                Do Until IsNothing(texto)
                    token = texto.Split(delimitador)
                    recuperaParametros = recuperaParametros & token(0)
                    texto = sR.ReadLine()

                    If Not IsNothing(texto) Then
                        recuperaParametros = recuperaParametros & ";"
                    End If
                Loop
                sR.Close()
            Catch e As Exception
                MsgBox("Erro: " & e.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Keeps only lines whose first field differs from Parametro and rewrites the file through
    ''' gravaLinhasEmArquivo. Mode "e" is not "c", so the file is overwritten. Blank lines are
    ''' dropped by that writer too, and if every line is removed the file ends up empty.
    ''' </summary>
    Public Shared Sub apagaLinhasArquivo(ByVal Caminho As String, ByVal Parametro As String, ByVal delimitador As String)
        'O parâmetro arquivo deve estar no formato Texto Delimitado
        Dim texto As String
        Dim token() As String
        Dim conteudo As String

        If System.IO.File.Exists(Caminho) Then
            Try
                conteudo = ""
                Dim sR As System.IO.StreamReader = New System.IO.StreamReader(Caminho)
                texto = sR.ReadLine()
                Do Until IsNothing(texto)
                    token = texto.Split(delimitador)
                    If token(0) <> Parametro Then
                        conteudo = conteudo & texto & vbLf
                    End If
                    texto = sR.ReadLine()
                Loop
                ' The reader must be closed before the same path is opened for writing, otherwise
                ' the rewrite fails with the file in use.
                sR.Close()

                Call gravaLinhasEmArquivo(Caminho, "e", conteudo)
            Catch e As Exception
                MsgBox("Erro: " & e.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads the first four bytes and returns Encoding.Unicode when they begin with any of the
    ''' listed byte order marks, and code page 1252 otherwise. It returns Nothing when the file
    ''' cannot be opened or read. AndAlso binds tighter than OrElse, so the condition is four
    ''' separate alternatives. A file shorter than four bytes leaves the unread positions at zero.
    ''' </summary>
    Public Shared Function CodificacaoArquivo(ByVal filePath As String) As Encoding
        Dim codificacao As Encoding = Nothing
        Try

            Dim fluxo As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            If fluxo.CanSeek Then
                Dim BOM As Byte() = New Byte(3) {}
                fluxo.Read(BOM, 0, 4)
                If BOM(0) = &HEF AndAlso BOM(1) = &HBB AndAlso BOM(2) = &HBF OrElse _
        BOM(0) = &HFF AndAlso BOM(1) = &HFE OrElse _
        BOM(0) = &HFE AndAlso BOM(1) = &HFF OrElse _
        (BOM(0) = 0 AndAlso BOM(1) = 0 AndAlso BOM(2) = &HFE AndAlso BOM(3) = &HFF) Then
                    ' Unicode BOMs (Byte Order Marks) from - http://www.unicode.org/faq/utf_bom.html#BOM
                    ' EF BB BF   - UTF8
                    ' FF FE      - UTF16 (Little Endian)
                    ' FE FF      - UTF16 (Big Endian)
                    ' 00 00 FE FF - UTF32, Big-Endian
                    codificacao = Encoding.Unicode
                Else
                    codificacao = Encoding.GetEncoding(1252)
                End If
                fluxo.Close()
            Else
                codificacao = Encoding.GetEncoding(1252)
            End If

            Return codificacao
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies through "cmd /C copy ... /Y", which overwrites the destination, and blocks until the
    ''' command exits. It returns silently without copying when either path contains a double quote,
    ''' because each path is wrapped in quotes on the command line. No copy result is reported to
    ''' the caller.
    ''' </summary>
    Public Shared Sub CopiaArquivoViaCMD(ByVal arquivo_origem As String, ByVal arquivo_destino As String)
        If InStr(arquivo_origem, """") > 0 OrElse InStr(arquivo_destino, """") > 0 Then
            Exit Sub
        End If

        Dim proc As New Process()
        proc.EnableRaisingEvents = False
        proc.StartInfo.FileName = "cmd.exe"
        proc.StartInfo.Arguments = "/C copy """ & arquivo_origem & """ """ & arquivo_destino & """ /Y"
        proc.StartInfo.CreateNoWindow = True
        proc.StartInfo.UseShellExecute = False
        proc.StartInfo.RedirectStandardOutput = True
        proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

        proc.Start()

        proc.WaitForExit()
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture, so "." is the decimal separator whatever the machine
    ''' locale; "12.50" gives 12.5. Bad input throws to the caller.
    ''' </summary>
    Public Shared Function ConverteValorDecimal(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Works out the line total first, rounded to 2 places when arredondamento is "A" and truncated
    ''' to 2 places for any other value. It then rounds the percentage of that total to 2 places and
    ''' formats it with FormatNumber in the current culture. For unit 1.238 and quantity 2, the
    ''' product 2.476 becomes 2.48 with "A" and 2.47 otherwise. A 10% discount is then Round(0.248)
    ''' or Round(0.247), which is 0.25 either way.
    ''' </summary>
    Public Shared Function CalculaValorDesconto(ByVal valor_unitario_str As String, ByVal qtde_str As String, ByVal percentual_desconto_str As String, ByVal arredondamento As String) As String
        Dim valor_unitario, qtde, percentual_desconto As Decimal
        Dim valor_desconto As Decimal
        Dim valor_total_sem_desconto As Decimal
        Dim valor_total_sem_desconto_trunc2 As Decimal

        valor_unitario = ConverteValorDecimal(valor_unitario_str)
        qtde = ConverteValorDecimal(qtde_str)
        percentual_desconto = ConverteValorDecimal(percentual_desconto_str)

        If arredondamento = "A" Then
            'Arredondamento
            valor_total_sem_desconto = Math.Round(valor_unitario * qtde, 2)
        Else
            'Truncamento
            valor_total_sem_desconto_trunc2 = Math.Truncate(valor_unitario * qtde * 100) / 100
            valor_total_sem_desconto = valor_total_sem_desconto_trunc2
        End If

        'Calcula o desconto percentual
        valor_desconto = Math.Round(valor_total_sem_desconto * percentual_desconto / 100, 2)

        CalculaValorDesconto = FormatNumber(valor_desconto, 2)
    End Function

    ''' <summary>
    ''' Returns 0 to 9 as digits and 10 onward as letters from Chr(65), so 10 gives "A", 12 gives
    ''' "C" and 35 gives "Z". Values above 35 continue past Z, and negative numbers come back as
    ''' their own text, such as "-1".
    ''' </summary>
    Public Shared Function NumeroFormatoCat52(ByVal numero As Integer) As String
        If numero < 10 Then
            Return numero.ToString()
        End If
        numero = numero - 10
        Return Chr(65 + numero).ToString()
    End Function

    ''' <summary>
    ''' Returns the whole file as text, or String.Empty when the file is missing or any read error
    ''' occurs, because the Catch block swallows the exception.
    ''' </summary>
    Public Shared Function RetornaConteudoArquivo(ByVal caminho As String) As String
        Dim strConteudoArquivo As String = String.Empty
        Try
            If Not File.Exists(caminho) Then
                'Não acho interessante gerar uma exception, pois fica dando erro na inicialização sempre que o arquivo não existir.
                Return String.Empty
            End If

            Dim strLeitor As StreamReader
            strLeitor = New StreamReader(caminho)
            strConteudoArquivo = strLeitor.ReadToEnd()
            strLeitor.Close()

        Catch ex As Exception
        End Try

        Return strConteudoArquivo
    End Function

    ''' <summary>
    ''' Returns False only when the sum of the payment values is below the subtotal after the
    ''' surcharge or discount. For "10.00###5.50", subtotal "20.00", type "2" and value "5.00", the
    ''' subtotal becomes 15.00 and the payments come to 15.50, so the result is True. An empty
    ''' strSubtotal returns True without parsing the payments. Values that do not parse throw to the
    ''' caller, since there is no Try here.
    ''' </summary>
    Public Shared Function ValorFormasPagamentoFechaCupom(ByVal ValorFormasPagamento As String, ByVal strSubtotal As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal GravarLog As Boolean) As Boolean
        Dim strFormasPagamento() As String
        Dim ValorTotalFormasPagamento As Decimal = 0
        Dim x1 As Integer
        Dim Subtotal As Decimal = 0

        If strSubtotal <> "" Then
            ' "###" is swapped for the single character ChrW(27) so a one-character Split can be
            ' used. That character already in the input would split too.
            strFormasPagamento = ValorFormasPagamento.Replace("###", ChrW(27)).Split(ChrW(27))

            Subtotal = Decimal.Parse(strSubtotal, System.Globalization.CultureInfo.InvariantCulture)

            'Acréscimo e desconto de valor do cupom
            If IsNumeric(ValorAcrescimoDesconto) Then
                If TipoAcrescimoDesconto = "1" Then
                    Subtotal = Subtotal + Decimal.Parse(ValorAcrescimoDesconto, System.Globalization.CultureInfo.InvariantCulture)
                Else
                    Subtotal = Subtotal - Decimal.Parse(ValorAcrescimoDesconto, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If

            'Soma os totais das formas de pagamento
            For x1 = 0 To strFormasPagamento.Length - 1
                ValorTotalFormasPagamento += Decimal.Parse(strFormasPagamento(x1), System.Globalization.CultureInfo.InvariantCulture)
            Next

            If ValorTotalFormasPagamento < Subtotal Then
                gravaLog("ValorFormasPagamentoFechaCupom", String.Format("[{0}], [{1}], [{2}], [{3}]", ValorFormasPagamento, strSubtotal, TipoAcrescimoDesconto, ValorAcrescimoDesconto), _
                    "False", String.Format("O valor fornecido para fechar o cupom é menor do que o necessário. Valor fornecido = {0}, subtotal do cupom = {1}.", ValorTotalFormasPagamento.ToString(), Subtotal.ToString()), _
                    GravarLog, LogType.Information)
                Return False
            End If
        End If

        gravaLog("ValorFormasPagamentoFechaCupom", String.Format("[{0}], [{1}], [{2}], [{3}]", ValorFormasPagamento, strSubtotal, TipoAcrescimoDesconto, ValorAcrescimoDesconto), _
             "True", String.Format("Valor de pagamento suficiente para fechar o cupom. Pagamento = {0}, Subtotal Cupom = {1}.", ValorTotalFormasPagamento.ToString(), Subtotal.ToString()), _
             GravarLog, LogType.Information)

        Return True
    End Function


#Region "  Quebra de texto para impressão "

    ''' <summary>
    ''' Quebra o texto em 'n' strings, utilizando a quebra de linha existente no texto.
    ''' </summary>
    ''' <param name="textoOriginal">Texto a ser quebrado.</param>
    ''' <param name="tamanhoMaximoDeCadaString">Tamanho máximo que cada string deverá ter.</param>
    ''' <param name="Verificador">Regex que verifica se a string passada em tempo de execução deve ser mantida inteira em uma única Linha.</param>
    ''' <returns>Uma lista de strings.</returns>    
    Public Shared Function QuebrarTextoEcf(ByVal textoOriginal As String, ByVal tamanhoMaximoDeCadaString As Integer, Optional ByVal Verificador As Regex = Nothing) As List(Of String)
        ' Each pass cuts at most tamanhoMaximoDeCadaString characters, preferring the last NewLine
        ' inside that window. When no NewLine is found, or it sits at position 0, the cut is made
        ' at the maximum. Text no longer than the maximum is taken whole, embedded line breaks
        ' included, and empty input yields one empty entry. With max 10, "ABC" & NewLine &
        ' "DEFGHIJKLM" gives "ABC" and then "DEFGHIJKLM".
        Dim indexParaQuebraDeLinha As Integer = 0
        Dim quebraDeLinha As String = System.Environment.NewLine

        ' A lista de retorno
        Dim retorno As New List(Of String)

        Do
            ' Utiliza como sendo o tamanho máximo do texto ou a primeira quebra de linha encontrada
            If textoOriginal.Length > tamanhoMaximoDeCadaString Then
                indexParaQuebraDeLinha = textoOriginal.Substring(0, tamanhoMaximoDeCadaString).LastIndexOf(quebraDeLinha)

                If indexParaQuebraDeLinha <= 0 Then
                    indexParaQuebraDeLinha = tamanhoMaximoDeCadaString
                End If
            Else
                indexParaQuebraDeLinha = textoOriginal.Length
            End If

            If Verificador Is Nothing Then
                ' Adiciona o texto encontrado até o index
                retorno.Add(textoOriginal.Substring(0, indexParaQuebraDeLinha))
            Else
                Dim row As String = textoOriginal.Substring(0, indexParaQuebraDeLinha)

                ' Each match splits the row at its matched text. For \d+ on "ab12cd", the pieces
                ' are "ab", then "12", then the remainder "cd", which is searched again and
                ' finally added.
                Dim separador As Match = Verificador.Match(row)

                ' Only the text before the first match and the matched text itself become separate
                ' entries. The text after the first match is kept whole and searched again.
                Do While (separador.Success)
                    Dim parts() As String = row.Split(New String() {separador.Value}, 2, System.StringSplitOptions.None)

                    row = String.Empty

                    Dim separoupreenchido As Boolean = False

                    For Each str As String In parts
                        If separoupreenchido Then
                            row &= str
                        Else
                            If str <> String.Empty Then
                                retorno.Add(str)
                            End If
                            retorno.Add(separador.Value)
                            separoupreenchido = True
                        End If
                    Next

                    separador = Verificador.Match(row)
                Loop

                ' The remainder is added even when empty, so "ab12" with \d+ yields "ab", "12" and
                ' "".
                retorno.Add(row)
            End If

            textoOriginal = textoOriginal.Substring(indexParaQuebraDeLinha)

            ' The break at the cut point is dropped here, so the next piece does not start with a
            ' blank line.
            If textoOriginal.StartsWith(quebraDeLinha) Then
                textoOriginal = textoOriginal.Substring(quebraDeLinha.Length)
            End If
        Loop While textoOriginal.Length > 0

        Return retorno
    End Function

    ''' <summary>
    ''' Quebra o texto em 'n' strings, utilizando o espaço em branco antes de estourar a margem.
    ''' </summary>
    ''' <param name="textoOriginal">Texto a ser quebrado.</param>
    ''' <param name="tamanhoMaximoDeCadaString">Tamanho máximo que cada string deverá ter.</param>
    ''' <param name="impressoraUtilizada">Modelo da impressora.</param>
    ''' <returns>Uma lista de strings.</returns>
    ''' <remarks>A impressora Sweda não aceita quebra de linha sem utilizar <l></l></remarks>
    Public Shared Function QuebrarTextoNaoFiscal(ByVal textoOriginal As String, ByVal tamanhoMaximoDeCadaString As Integer, ByVal impressoraUtilizada As ImpressoraNaoFiscalUtilizada) As List(Of String)
        ' Each pass prefers the last line break in the window, then the space after which the cut
        ' falls, and only then a hard cut at the maximum. With max 10, "AAAA BBBB CCCC" finds the
        ' last space at index 9, so it yields "AAAA BBBB " with the space kept at its end, and
        ' then "CCCC". For enum value 3, the break looked for and stripped is "<l></l>" instead of
        ' NewLine.
        Dim index As Integer = 0
        Dim retorno As New List(Of String)

        Dim quebraDeLinha As String
        quebraDeLinha = System.Environment.NewLine

        If impressoraUtilizada = ImpressoraNaoFiscalUtilizada.Sweda Then
            quebraDeLinha = "<l></l>"
        End If

        Do
            If textoOriginal.Length > tamanhoMaximoDeCadaString Then
                index = textoOriginal.Substring(0, tamanhoMaximoDeCadaString).LastIndexOf(quebraDeLinha)

                If index <= 0 Then
                    index = textoOriginal.Substring(0, tamanhoMaximoDeCadaString).LastIndexOf(" ") + 1

                    ' A value of 1 or less means there is no space, or only one at position 0.
                    ' Cutting there would give an empty or space-only piece, so the full width is
                    ' used instead.
                    If index <= 1 Then
                        index = tamanhoMaximoDeCadaString
                    End If
                End If
            Else
                index = textoOriginal.Length
            End If

            retorno.Add(textoOriginal.Substring(0, index))

            textoOriginal = textoOriginal.Substring(index)

            If textoOriginal.StartsWith(quebraDeLinha) Then
                textoOriginal = textoOriginal.Substring(quebraDeLinha.Length)
            End If

        Loop While textoOriginal.Length > 0

        Return retorno
    End Function

#End Region

    ''' <summary>
    ''' Limpa o arquivo de fita EAD na Daruma 1.2.6
    ''' </summary>
    ''' <param name="caminhoArquivo">Arquivo alvo da limpeza.</param>    
    Public Shared Sub RemoveLinhaEad(ByVal caminhoArquivo As String)
        ' Unlike the other file helpers, this one throws when the file is missing instead of
        ' showing a message box.
        If (Not File.Exists(caminhoArquivo)) Then
            Throw New FileNotFoundException("O arquivo especificado não existe.")
        End If

        Dim novoConteudo As New List(Of String)
        ' The same code page is used for reading and writing, so the kept lines are written back
        ' in the encoding they were read with. WriteAllLines ends every line, the last included,
        ' with NewLine.
        Dim codificacao As Text.Encoding = Text.Encoding.GetEncoding(28591)

        For Each linha As String In File.ReadAllLines(caminhoArquivo, codificacao)
            ' Only lines beginning with "EAD" in exactly that case, at the very first column, are
            ' removed.
            If (Not linha.StartsWith("EAD")) Then
                novoConteudo.Add(linha)
            End If
        Next

        File.WriteAllLines(caminhoArquivo, novoConteudo.ToArray(), codificacao)
    End Sub

    ''' <summary>
    '''  Gera um nome de arquivo no formato do Cotepe/Ato 17/2004
    ''' </summary>
    ''' <param name="tipoArquivo">MF para Memória Fiscal, MFD para Memória Fiscal Detalhada</param>
    Public Shared Function GeraNomeArquivoAtoCotepe1704(tipoArquivo As String, numeroSerieEcf As String, caminho As String) As String
        ' Only "MF", "MFD" and "TDM" in that exact case are accepted, and the folder must already
        ' exist. For folder "C:\saida", type "MFD" and serial "X1", the result is
        ' "C:\saida\MFDX1_" followed by the yyyyMMdd date, "_", the HHmmss time and ".txt".
        Dim arquivosPermitidos As String() = {"MF", "MFD", "TDM"}
        If Not Array.Exists(arquivosPermitidos, Function(m As String) m.Equals(tipoArquivo)) Then
            Throw New ArgumentException("O tipo de arquivo """ & tipoArquivo & """ não é válido")
        End If

        If [String].IsNullOrEmpty(numeroSerieEcf) Then
            Throw New ArgumentException("O número de série do ECF é obrigatório")
        End If

        If Not Directory.Exists(caminho) Then
            Throw New DirectoryNotFoundException("""" & caminho & """ não é um diretório válido")
        End If

        ' A trailing backslash is added when missing so the folder and the file name are not
        ' joined into one segment.
        If Not caminho.EndsWith("\") Then
            caminho += "\"
        End If
        Return [String].Format("{0}{1}{2}_{3}_{4}.txt", caminho, tipoArquivo, numeroSerieEcf, DateTime.Now.ToString("yyyyMMdd"), DateTime.Now.ToString("HHmmss"))
    End Function

    ''' <summary>
    ''' Cuts text into consecutive pieces of length characters, with a shorter last piece: "ABCDEFG"
    ''' with 3 gives "ABC", "DEF" and "G". Empty text gives an empty array.
    ''' </summary>
    Public Shared Function SplitByLength(text As String, length As Integer) As String()
        If text Is Nothing Then
            Throw New ArgumentException("Text não pode ser nulo")
        End If

        If length < 1 Then
            Throw New ArgumentException("Length deve ser maior que zero")
        End If

        ' The ceiling of 7 / 3 is 3; this count is only the list's starting capacity and does not
        ' limit the loop.
        Dim ctdPartes As Integer = CInt(Math.Ceiling(text.Length / CDbl(length)))
        Dim partes As New List(Of String)(ctdPartes)
        Dim posInicial As Integer = 0
        Dim tamanhoParte As Integer

        Do While posInicial < text.Length
            ' Near the end, the piece is shortened to the characters that remain so Substring
            ' never reads past the text.
            If posInicial + length > text.Length Then
                tamanhoParte = text.Length - posInicial
            Else
                tamanhoParte = length
            End If

            partes.Add(text.Substring(posInicial, tamanhoParte))
            posInicial += tamanhoParte
        Loop

        Return partes.ToArray()
    End Function

    ''' <summary>
    ''' Returns Nothing, empty or short text unchanged and otherwise the first maxLength characters.
    ''' maxLength must be zero or more, because a negative value makes Substring throw for non-empty
    ''' text.
    ''' </summary>
    Public Shared Function Truncate(ByVal text As String, ByVal maxLength As Integer) As String
        If String.IsNullOrEmpty(text) OrElse text.Length <= maxLength Then
            Return text
        End If

        Return text.Substring(0, maxLength)
    End Function

End Class
