''' <summary>
''' Checks that Gerenciador.NovaImpressora throws NotImplementedException for model codes "1" and
''' "9", whatever the other arguments are.
''' </summary>
Public Class GerenciadorTests

    <Theory>
    <InlineData("1")>
    <InlineData("9")>
    Public Sub NovaImpressora_RecusaModeloDescontinuadoOuDesconhecido(modelo As String)
        Assert.Throws(Of NotImplementedException)(Function() New ECF.Gerenciador().NovaImpressora(modelo, False, False, "Fendatra POS"))
    End Sub

End Class
