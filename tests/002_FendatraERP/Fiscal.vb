Imports System.IO
Imports Fendatra.ERP.ECF

''' <summary>
''' The fiscal facade opened as a caller opens it, on the stand-in of the model's DLL.
''' </summary>
Friend Module Fiscal

    ''' <summary>
    ''' The drivers' work folder, drive and log folder, as on the shop's machine: the Windows names,
    ''' which Directory.Exists sees literally under Mono, and the folders MONO_IOMAP maps them to for
    ''' files.
    ''' </summary>
    Sub CriaPastas()
        For Each pasta In {"C:\Fendatra\", "C:\", "C:/Fendatra", "C:/fendatra"}
            Directory.CreateDirectory(pasta)
        Next
    End Sub

    ''' <summary>
    ''' Sweda ST120 ("8") starts with CONVECF calls that take "ByRef String" parameters, which Mono's
    ''' marshaller refuses: the facade reports 1 there; its calls without them still run.
    ''' </summary>
    Function Abre(modelo As String) As ImpressorasFiscais
        Dim ecf As New ImpressorasFiscais()
        ecf.inicializa(modelo, "False", "", "False")
        Assert.Equal(If(modelo = "8", 1, 0), ecf.IniciaComunicacao("COM1"))
        Return ecf
    End Function

End Module
