Imports bdPlaneamiento

''' <summary>bdPlaneamiento: the password that ucUsuarioUA stores for a planning portal user.</summary>
Public Class PlaneamientoTests

    <Fact>
    Public Sub ObtieneSHA1Passwd_GuardaElSHA1ConPrefijoComoLosUsuariosDelPrograma()
        Dim u As New usuariospap
        Assert.Equal("d1f0c25b52a721527e4aeebba7632024a66729bc", u.ObtieneSHA1Passwd("Pl4neamiento"))
        Assert.Equal(tsl5.crypt.SHA1("GarsaNor." & "Pl4neamiento"), u.ObtieneSHA1Passwd("Pl4neamiento"))
    End Sub

End Class
