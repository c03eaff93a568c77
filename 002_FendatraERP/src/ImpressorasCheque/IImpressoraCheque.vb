' Declares two cheque printer contracts. The first is a plain interface with Fendatra_ prefixed
' printing and result-handling methods. The second is COM-visible and dual, and its inicializa
' takes the ImpCheque and PortaCom strings next to the unprefixed printing calls.
Imports System.Runtime.InteropServices

Namespace ImpressorasCheque
  Public Interface IImpressoraCheque
    Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer
    ''' <summary>
    ''' Every cheque field, including the value and the date, travels as String, so their formatting
    ''' is left to the caller.
    ''' </summary>
    Function Fendatra_ImprimeCheque(ByVal NumeroBanco As String, ByVal ValorCheque As String, ByVal Favorecido As String, ByVal Cidade As String, ByVal DataCheque As String) As Integer
    Function Fendatra_ImprimeTextoNaoFormatado(ByVal Texto As String) As Integer
  End Interface

  <ComVisibleAttribute(True), _
  InterfaceType(ComInterfaceType.InterfaceIsDual), _
  Guid("E5EED80A-80D1-42B7-BC50-A0BDF94CD6B2")> _
Public Interface IImpressorasDeCheque

    Sub inicializa(ByVal ImpCheque As String, ByVal PortaCom As String)

    Function ImprimeCheque(ByVal NumeroBanco As String, ByVal ValorCheque As String, ByVal Favorecido As String, ByVal Cidade As String, ByVal DataCheque As String) As Integer
    Function ImprimeTextoNaoFormatado(ByVal Texto As String) As Integer

  End Interface
End Namespace
