' Code-behind for a WPF user control that edits a Sociedades record, part of the partial class
' ucSociedad. It fills the form's combo boxes from lookup tables in bd, sets the docking panel's
' caption and tag from the control state and the record's NIF, and, on load, records a search
' control type and caps one field's length.
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports tsWPF.Comun
Imports DevExpress.Xpf.Docking
Imports bdCOASVD
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports tsUtils
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class ucSociedad
    Inherits tsUserControl

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        ' Each combo gets its own list from a separate query. ToList runs the query at once, so no
        ' two controls share a list instance.
        cbTipoDomicilio.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TD" Order By T.Descripcion).ToList
        cbTipoDomicilio1.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TD" Order By T.Descripcion).ToList
        cbTipoDomicilio2.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TD" Order By T.Descripcion).ToList
        cbTipoDomicilio3.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TD" Order By T.Descripcion).ToList
        cbTipoDomicilio4.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TD" Order By T.Descripcion).ToList

        ' Same pattern for the direction combos, filtered by a different enumeration group.
        cbTipoDireccion1.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TDCO" Order By T.Descripcion).ToList
        cbTipoDireccion2.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TDCO" Order By T.Descripcion).ToList
        cbTipoDireccion3.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TDCO" Order By T.Descripcion).ToList
        cbTipoDireccion4.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TDCO" Order By T.Descripcion).ToList

        cbTipoCol.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TASO" Order By T.Descripcion).ToList
        cbTipoOSoc.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "TASO" Order By T.Descripcion).ToList

        ' Insurers are sorted by ValorAlfabeticoLargo, unlike the other enumeration lists, which
        ' are sorted by Descripcion.
        cbCiaSeguro.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "CIAS" Order By T.ValorAlfabeticoLargo).ToList

        ' Only municipalities whose CodigoProvincia equals this fixed code are offered, sorted by
        ' name.
        cbCodigoMunicipio.ItemsSource = (From T In bd.Municipios Where T.CodigoProvincia = "41" Order By T.Nombre).ToList

        cbCargoCol.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "CARG" Order By T.Descripcion).ToList
        cbCargoOSoc.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "CARG" Order By T.Descripcion).ToList

        ' The profession list leaves out the single entry with code PROF.ARQ.
        cbProfesion.ItemsSource = (From T In bd.Enumeraciones Where T.GruposEnumeraciones.Grupo = "PROF" AndAlso Not T.Codigo = "PROF.ARQ" Order By T.Descripcion).ToList

        cbProvinciaResidencia.ItemsSource = (From P In bd.Provincias Order By P.Nombre).ToList

    End Sub

    Public Overrides Sub EstableceTitulo()

        ' Outside the Buscando state, the caption is the fixed "Sociedad Nuevo" and DataContext is
        ' never read.
        If Estado = EstadosAplicacion.Buscando Then
            ' With _idLog = 7 and NIF N, the caption becomes "Sociedad N RC: 7". The tag is built
            ' in a different format from the caption.
            If _idLog.HasValue Then
                ' DataContext must hold a Sociedades here; otherwise the conversion or the NIF
                ' access throws.
                Dim Sociedad As Sociedades = DataContext
                docpanel.Caption = "Sociedad " & Sociedad.NIF & " RC: " & _idLog.ToString
                docpanel.Tag = "Sociedad. RC." & Sociedad.NIF & "RC: " & _idLog.ToString
            Else
                Dim Sociedad As Sociedades = DataContext
                docpanel.Caption = "Sociedad " & Sociedad.NIF
                docpanel.Tag = "Sociedad." & Sociedad.NIF
            End If
        Else
            docpanel.Caption = "Sociedad Nuevo"
            docpanel.Tag = "Sociedad.Nuevo"
        End If

    End Sub

    Public Overrides Sub Cargado()


        Tipo_ucControlBusqueda = GetType(ucSociedades)
        ' CInt turns the string into 78, limiting teInscReg input to 78 characters.
        teInscReg.MaxLength = CInt("78")

    End Sub

End Class
