Namespace ECF.Impressoras
    Partial Friend Class Epson_TM_T81F

        ''' <summary>
        ''' Only copies the logging flag, the line-printing flag and the application name; no
        ''' printer call happens here.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
            _nomeAplicativo = nomeAplicativo
        End Sub

    End Class
End Namespace
