' Declares a COM-visible dual contract for a non-fiscal printer. It covers communication setup, a
' power check, text and QR code printing, cutter and drawer actions, and a log flag, and its
' methods return Integer.
Imports System.Runtime.InteropServices

Namespace ENF
''' <summary>
''' The fixed Guid keeps the COM interface identity the same across builds; changing it breaks
''' clients bound to the old identity.
''' </summary>
<ComVisibleAttribute(True), _
  InterfaceType(ComInterfaceType.InterfaceIsDual), _
  Guid("E505D0DA-5AFF-492F-A766-7D5446253751")> _
Interface IImpressora

    Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer
    ' Inicialização
    Function Fendatra_CarregamentoDependencias() As Integer
    Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer
    Function Fendatra_FinalizaComunicacao() As Integer


    ' UTILIDADES
    Function Fendatra_VerificaImpressoraLigada() As Integer
    Function Fendatra_ImprimeTexto(ByVal Texto As String) As Integer
    Function Fendatra_ImprimeQrCode(ByVal Valor As String, ByVal Tamanho As String) As Integer
    Function Fendatra_AcionaGuilhotina() As Integer
    Function Fendatra_AbreGaveta() As Integer


    'PROPRIEDADES
    Property gravaLogI() As Boolean

End Interface
End Namespace
