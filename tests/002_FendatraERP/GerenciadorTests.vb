Public Class GerenciadorTests

    <Theory>
    <InlineData("9")>
    <InlineData("")>
    Public Sub NovaImpressora_RecusaModeloDesconhecido(modelo As String)
        Assert.ThrowsAny(Of Exception)(Function() New ECF.Gerenciador().NovaImpressora(modelo, False, False, "Fendatra POS"))
    End Sub

End Class
