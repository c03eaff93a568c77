Imports System.Runtime.InteropServices
Imports Fendatra.ERP.ImpressorasCheque

Namespace ImpressorasCheque
''' <summary>
''' COM clients find this class through its GUID and ProgId. Changing either breaks callers that are
''' already registered.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<Guid("6792BEE4-E1DD-4B78-AEB3-DF52DA258679")> _
<ProgId("Activex.ImpressorasDeCheque")> _
<ComDefaultInterface(GetType(IImpressorasDeCheque))> _
Public Class ImpressorasDeCheque
    Implements IImpressorasDeCheque

    ''' <summary>
    ''' da compatibilidade com versão anterior xp
    ''' </summary>
    Dim _ImpressoraCheque As IImpressoraCheque
    ''' <summary>
    ''' da compatibilidade com versão anterior xp
    ''' </summary>
    Public Property ImpressoraCheque As IImpressoraCheque
        Get
            ' If inicializa was never called, this falls back to the Sotomaq on COM2, and the
            ' thread keeps its own culture.
            If IsNothing(_ImpressoraCheque) Then
                _ImpressoraCheque = New GerenciadorCheques().NovaImpressora()
            End If
            Return _ImpressoraCheque
        End Get
        Set(value As IImpressoraCheque)
            _ImpressoraCheque = value
        End Set
    End Property

    Public Sub inicializa(ByVal ImpCheque As String, ByVal PortaCom As String) Implements IImpressorasDeCheque.inicializa
        ' Sets the culture only on the calling thread.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("pt-BR") 'Para trabalhar com o ponto ao invés de vírgula
        ImpressoraCheque = New GerenciadorCheques().NovaImpressora(ImpCheque, PortaCom)
    End Sub

    Public Function ImprimeCheque(ByVal NumeroBanco As String, ByVal ValorCheque As String, ByVal Favorecido As String, ByVal Cidade As String, ByVal DataCheque As String) As Integer Implements IImpressorasDeCheque.ImprimeCheque
        Return ImpressoraCheque.Fendatra_ImprimeCheque(NumeroBanco, ValorCheque, Favorecido, Cidade, DataCheque)
    End Function

    Public Function ImprimeTextoNaoFormatado(ByVal Texto As String) As Integer Implements IImpressorasDeCheque.ImprimeTextoNaoFormatado
        Return ImpressoraCheque.Fendatra_ImprimeTextoNaoFormatado(Texto)
    End Function

End Class
End Namespace
