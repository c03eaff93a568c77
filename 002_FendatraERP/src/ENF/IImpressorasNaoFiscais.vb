' Declares the public COM dual interface for non-fiscal printers: inicializa takes the model and
' log settings, and the connection, status and printing calls all return Integer.
Imports System.Runtime.InteropServices

Namespace ENF
<ComVisibleAttribute(True), _
  InterfaceType(ComInterfaceType.InterfaceIsDual)> _
  <Guid("B199E7E7-C435-4339-8965-2C8D5ACFFE32")> _
  Public Interface IImpressorasNaoFiscais
    Sub inicializa(ByVal modeloEnf As String, ByVal log As String)

    ' INICIALIZACAO
    Function CarregamentoDependencias() As Integer
    Function IniciaComunicacao(ByVal porta As String) As Integer
    Function FinalizaComunicacao() As Integer
    Function VerificaImpressoraLigada() As Integer

    ' UTILIDADES
    Function AbreGaveta() As Integer
    ''' <summary>
    ''' These three keep the Fendatra_ prefix, unlike the other members of this interface.
    ''' </summary>
    Function Fendatra_ImprimeTexto(ByVal Texto As String) As Integer
    Function Fendatra_ImprimeQrCode(ByVal Valor As String, ByVal Tamanho As String) As Integer
    Function Fendatra_AcionaGuilhotina() As Integer

  End Interface
End Namespace
