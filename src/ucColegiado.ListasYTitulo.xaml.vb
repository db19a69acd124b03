' Fills the lookup combo boxes of the member editor from the enumeration, municipality and enum
' data in bd, sets the docking panel caption and tag from the application state, and on load sets
' the search control type and the length limit of the address text boxes. Each member overrides a
' hook of tsWPF.tsUserControl.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Imports DevExpress.Xpf.Grid
Imports tsWPF.Comun
Imports tsWPF
Imports ComunSOLDEREL
Imports BBDDServidor
Imports ProcesosServidor
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl


    'BBDD --------------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------------------

    'Propiedades --------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------------------

    'Controles ---------------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------------------

    'Procedimientos heredados -------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Procedimiento para establecer los DataContext de los controles secundarios
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        ' All entries of group "TIN" are split by ValorAlfabetico1: entries where it is Nothing or
        ' empty become types, and the rest become subtypes, so each entry appears in exactly one
        ' of the two combos. The Where results are lazy and are evaluated over the materialized
        ' lTiposInf list.
        lTiposInf = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "TIN").ToList
        cbTipo.ItemsSource = lTiposInf.Where(Function(x) x.ValorAlfabetico1 Is Nothing OrElse x.ValorAlfabetico1 = "")
        cbSubtipo.ItemsSource = lTiposInf.Where(Function(x) x.ValorAlfabetico1 IsNot Nothing AndAlso x.ValorAlfabetico1 <> "")

        ' The five address-type combos share one list instance sorted by Descripcion, so the query
        ' runs once rather than once per combo.
        Dim lTiposDomicilio As List(Of bdCOASVD.Enumeraciones) = bd.Enumeraciones.Where(Function(t) t.GruposEnumeraciones.Grupo = "TD").OrderBy(Function(x) x.Descripcion).ToList
        cbTipoDomicilio.ItemsSource = lTiposDomicilio
        cbTipoDomicilio1.ItemsSource = lTiposDomicilio
        cbTipoDomicilio2.ItemsSource = lTiposDomicilio
        cbTipoDomicilio3.ItemsSource = lTiposDomicilio
        cbTipoDomicilio4.ItemsSource = lTiposDomicilio

        ' As with the address types, one sorted "TDCO" list is queried once and shared by the four
        ' direction-type combos.
        Dim lTiposDireccion As List(Of bdCOASVD.Enumeraciones) = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "TDCO").OrderBy(Function(x) x.Descripcion).ToList
        cbTipoDireccion1.ItemsSource = lTiposDireccion
        cbTipoDireccion2.ItemsSource = lTiposDireccion
        cbTipoDireccion3.ItemsSource = lTiposDireccion
        cbTipoDireccion4.ItemsSource = lTiposDireccion

        ' The sex options come from the SexoENUM enum type rather than from a database group.
        cbSexo.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.Colegiados.SexoENUM), Nothing)
        cbTipoColegiado.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "TIPCOL").OrderBy(Function(X) X.Descripcion).ToList
        cbCausaBaja.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "CBA").OrderBy(Function(X) X.Descripcion).ToList
        ' The insurer and country lists are sorted by ValorAlfabeticoLargo, while the other groups
        ' are sorted by Descripcion.
        cbCiaSeguro.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "CIAS").OrderBy(Function(X) X.ValorAlfabeticoLargo).ToList
        cbColegio.ItemsSource = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "COR").OrderBy(Function(X) X.Descripcion).ToList

        ' Only municipalities whose CodigoProvincia is "41" are offered.
        cbCodigoMunicipio.ItemsSource = bd.Municipios.Where(Function(x) x.CodigoProvincia = "41").OrderBy(Function(X) X.Nombre).ToList
        Dim lPaises As List(Of bdCOASVD.Enumeraciones) = bd.Enumeraciones.Where(Function(x) x.GruposEnumeraciones.Grupo = "PAIS").OrderBy(Function(X) X.ValorAlfabeticoLargo).ToList
        cbNacionalidadActual.ItemsSource = lPaises
        cbNacionalidadNacimiento.ItemsSource = lPaises
        cbPaisNacimiento.ItemsSource = lPaises

    End Sub

    ''' <summary>
    ''' Procedimientos para establecer el titulo del control
    ''' </summary>
    Public Overrides Sub EstableceTitulo()

        ' In edit mode DataContext must be a Colegiados: DirectCast fails on any other type, and
        ' c.NumeroColegiado fails if it is Nothing.
        If Estado = Comun.EstadosAplicacion.Edicion Then
            If _idLog IsNot Nothing Then

                Dim c As bdCOASVD.Colegiados = DirectCast(DataContext, bdCOASVD.Colegiados)

                ' When a log id is present, it is appended. For example, member number 123 with
                ' _idLog 7 gives the caption "Colegiado 123 RC: 7".
                docpanel.Caption = "Colegiado " & c.NumeroColegiado & " RC: " & _idLog.ToString
                docpanel.Tag = "Colegiado. RC." & c.NumeroColegiado & "RC: " & _idLog.ToString
            Else
                Dim c As bdCOASVD.Colegiados = DirectCast(DataContext, bdCOASVD.Colegiados)

                docpanel.Caption = "Colegiado " & c.NumeroColegiado
                docpanel.Tag = "Colegiado." & c.NumeroColegiado
            End If
        Else
            ' Any state other than Edicion is captioned as a new member, and DataContext is not
            ' read.
            docpanel.Caption = "Colegiado Nuevo"
            docpanel.Tag = "Colegiado.Nuevo"
        End If
    End Sub

    Public Overrides Sub Cargado()

        ' Records ucColegiados as the search control type for this editor.
        Tipo_ucControlBusqueda = GetType(ucColegiados)


        'PAROL MAXIMO DE CAMPOS DE DIRECCION


        teDomicilio.MaxLength = 48

        ' All five address text boxes share the same 48-character limit. MaxLength restricts typed
        ' input only, not text set from code or through bindings.
        teDomicilio1.MaxLength = 48
        teDomicilio2.MaxLength = 48
        teDomicilio3.MaxLength = 48
        teDomicilio4.MaxLength = 48
    End Sub


End Class
