Imports VelreRex

Public Class UtilsCertTests
    Private Shared ReadOnly ClavesCA = Certificados.Claves()
    Private Shared ReadOnly ClavesUsuario = Certificados.Claves()
    Private Shared ReadOnly CA As Byte() = Certificados.Emite("CN=CA Pruebas,O=Colegio", ClavesCA, "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2020#, #1/1/2040#)
    Private Shared ReadOnly Usuario As Byte() = Certificados.Emite("CN=Colegiado Uno,SERIALNUMBER=12345678Z", ClavesUsuario, "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2024#, #1/1/2026#)

    <Fact>
    Public Sub CalcularSHA1Str_DaElHashEnHexadecimal()
        Assert.Equal("A9993E364706816ABA3E25717850C26C9CD0D89D", UtilsCert.CalcularSHA1Str(Text.Encoding.ASCII.GetBytes("abc")))
    End Sub

    <Fact>
    Public Sub ValidoCertSinRevoc_ComprobaEmisorFirmaYVigencia()
        Dim msj As String = Nothing
        Assert.True(UtilsCert.ValidoCertSinRevoc(Usuario, CA, #6/1/2025#, msj))
        Assert.Null(msj)
        Assert.False(UtilsCert.ValidoCertSinRevoc(Usuario, CA, #6/1/2027#, msj))
        Assert.Contains("caducado", msj)
        Dim otro = Certificados.Emite("CN=CA Pruebas,O=Colegio", Certificados.Claves(), "CN=CA Pruebas,O=Colegio", ClavesCA, #1/1/2020#, #1/1/2040#)
        Assert.False(UtilsCert.ValidoCertSinRevoc(Usuario, otro, #6/1/2025#, msj))
        Assert.Contains("Firma NO válida", msj)
    End Sub

    <Fact>
    Public Sub BuscarCertPadre_EligeElQueFirma()
        Dim otraCA = Certificados.Emite("CN=Otra,O=Colegio", Certificados.Claves(), "CN=Otra,O=Colegio", ClavesCA, #1/1/2020#, #1/1/2040#)
        Assert.Equal(1, UtilsCert.BuscarCertPadre(Usuario, {otraCA, CA}))
        Assert.Equal(-1, UtilsCert.BuscarCertPadre(Usuario, {otraCA}))
    End Sub

    <Fact>
    Public Sub ObtenerValorAtributoDN_LeeElCN()
        Assert.Equal("Colegiado Uno", UtilsCert.ObtenerValorAtributoDN(Usuario))
        Assert.Equal("CA Pruebas", UtilsCert.ObtenerValorAtributoDN(Usuario, delSubject:=False))
    End Sub
End Class
