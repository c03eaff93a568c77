Namespace ECF.Impressoras
    Partial Friend Class Urano_1EF

        ''' <summary>
        ''' Keeps only the logging flag and the line-printing flag; this model receives no
        ''' application name.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
        End Sub

    End Class
End Namespace
