Imports System.IO
Imports System.IO.Compression
Imports System.Linq.Dynamic
Imports tsWPF
Imports tsWPF.Utilidades

Public Class TsWPFTests

    Public Class Fila
        Public Property idColegiado As Integer
        Public Property Importe As Decimal
        Public Property Apellidos As String
        Public Property Nombre As String
        Public Property NIF As String
    End Class

    Private Shared ReadOnly Filas As New List(Of Fila) From {
        New Fila With {.idColegiado = 25, .Importe = 12.5D, .Apellidos = "García Pérez", .Nombre = "Ana", .NIF = "12345678Z"},
        New Fila With {.idColegiado = 7, .Importe = 25D, .Apellidos = "Martín García", .Nombre = "Luis", .NIF = "87654321X"},
        New Fila With {.idColegiado = 8, .Importe = 3D, .Apellidos = "Ruiz", .Nombre = "Ana", .NIF = "11111111H"}}

    Private Shared Function Ids(Expresion As String, Optional Parametros As Object() = Nothing) As Integer()
        Return Filas.AsQueryable.Where(Expresion, If(Parametros, New Object() {})).Select(Function(f) f.idColegiado).ToArray
    End Function

    <Fact>
    Public Sub GeneraExpresionBusqueda_FiltraLaListaComoLasPantallas()
        ' Each word must match some field; numeric fields only take words that are numbers.
        Dim e = Varias.GeneraExpresionBusqueda("García 25", {"idColegiado", "Importe"}, {"Apellidos", "Nombre"}, Nothing, Nothing, "and")
        Assert.Equal({25, 7}, Ids(e))
        Assert.Equal({25}, Ids(Varias.GeneraExpresionBusqueda("Ana Pérez", Nothing, {"Apellidos", "Nombre"}, Nothing, Nothing, "and")))
        Assert.Equal({25, 7, 8}, Ids(Varias.GeneraExpresionBusqueda("Ana Luis", Nothing, {"Apellidos", "Nombre"}, Nothing, Nothing, "or")))
        ' Equality and prefix fields.
        Assert.Equal({8}, Ids(Varias.GeneraExpresionBusqueda("11111111H", Nothing, Nothing, {"NIF"})))
        Assert.Empty(Ids(Varias.GeneraExpresionBusqueda("1111", Nothing, Nothing, {"NIF"})))
        Assert.Equal({7}, Ids(Varias.GeneraExpresionBusqueda("8765", Nothing, Nothing, Nothing, {"NIF"})))
        ' With parameters the words travel in Parametros (the list and dialog screens' form).
        Dim p As Object() = Nothing
        Dim ep = Varias.GeneraExpresionBusqueda("Ana 8", {"idColegiado"}, Nothing, {"Nombre"}, Nothing, p, Nothing, "and")
        Assert.Equal("(Nombre.Contains(@0)) and (idColegiado = 8 or Nombre.Contains(@1))", ep)
        Assert.Equal(New Object() {"Ana", "8"}, p)
        Assert.Equal({8}, Ids(ep, p))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusqueda_CasosLimite()
        ' No words, or words that fit no field, give no condition (the screens then list everything).
        Assert.Equal("", Varias.GeneraExpresionBusqueda("   ", {"idColegiado"}, {"Apellidos"}))
        Assert.Equal("", Varias.GeneraExpresionBusqueda(Nothing, {"idColegiado"}, {"Apellidos"}))
        Assert.Equal("", Varias.GeneraExpresionBusqueda("Ana", {"idColegiado"}))
        Dim p As Object() = Nothing
        Assert.Equal("", Varias.GeneraExpresionBusqueda("", Nothing, Nothing, {"Nombre"}, Nothing, p))
        Assert.Empty(p)
        ' A quote in the text stays inside the literal.
        Dim e = Varias.GeneraExpresionBusqueda("O""Brien", Nothing, {"Apellidos"})
        Assert.Equal("(Apellidos.Contains(""O""""Brien""))", e)
        Assert.Empty(Ids(e))
        ' Decimal numbers are read in the given culture and written invariant.
        Assert.Equal("(Importe = 12.5)", Varias.GeneraExpresionBusqueda("12,5", {"Importe"}, Nothing, Nothing, Nothing, p, Globalization.CultureInfo.GetCultureInfo("es-ES")))
        Assert.Throws(Of ArgumentException)(Function() Varias.GeneraExpresionBusqueda("ana", Nothing, {"Nombre"}, Nothing, Nothing, "xor"))
    End Sub

    <Fact>
    Public Sub GeneraExpresionBusqueda_DejaFueraLosCamposSinNombre()
        ' ucLiquidaciones searches with blank field names only: its text filters nothing, and Where takes the expression.
        Dim e = Varias.GeneraExpresionBusqueda("García 5", {""}, {"", ""}, Nothing, Nothing, "and")
        Assert.Equal({25, 7, 8}, Ids(e))
        ' A blank name beside a named field is left out.
        Assert.Equal("(Apellidos.Contains(""García""))", Varias.GeneraExpresionBusqueda("García", {" "}, {"", "Apellidos"}))
    End Sub

    <Fact>
    Public Sub Permisos_GuardarYEliminarSegunDerechosYRegistro()
        ' ucTramiteCA clears Nuevos to hide the New button and is opened new from ucRegistroEnt: it saves with Modificar.
        Dim p As New Permisos With {.Consultar = True, .Nuevos = False, .Modificar = True, .Eliminar = True}
        Assert.True(p.PermiteGuardar(True))
        Assert.True(p.PermiteGuardar(False))
        ' Nuevos alone saves the new record it started, not a stored one.
        p = New Permisos With {.Consultar = True, .Nuevos = True, .Modificar = False, .Eliminar = True}
        Assert.True(p.PermiteGuardar(True))
        Assert.False(p.PermiteGuardar(False))
        Assert.True(p.PermiteEliminar(False))
        Assert.False(p.PermiteEliminar(True))
        p.Consultar = False
        Assert.False(p.PermiteGuardar(True))
        Assert.False(p.PermiteEliminar(False))
    End Sub

    <Fact>
    Public Sub Estados_TienenLosNumerosQueUsanLasPantallas()
        ' ucColegiado returns 1 for a new member and 2 for a stored one, and tests Insertando, Nuevo, Edicion and Consulta.
        Dim Nuevo = CType(1, Comun.EstadosAplicacion), Guardado = CType(2, Comun.EstadosAplicacion)
        Assert.Equal(Comun.EstadosAplicacion.Insertando, Nuevo)
        Assert.Equal(Comun.EstadosAplicacion.Nuevo, Nuevo)
        Assert.Equal(Comun.EstadosAplicacion.Edicion, Guardado)
        Assert.Equal(Comun.EstadosAplicacion.Consulta, Guardado)
        Assert.True(Comun.EsNuevo(Nuevo))
        Assert.True(Comun.EsNuevo(Comun.EstadosAplicacion.campos_nuevo))
        Assert.False(Comun.EsNuevo(Guardado))
        ' ucTramite, ucSerieFactura and ucComunicacionInterna return Modificado for a stored record, the state a new one takes once saved.
        Assert.Equal(Guardado, Comun.EstadosAplicacion.Modificado)
        ' ucSociedad returns Modificar for a stored firm and udtSociedad titles it when the state is Buscando.
        Assert.Equal(Comun.EstadosAplicacion.Modificar, Comun.EstadosAplicacion.Buscando)
        Assert.Equal(Comun.EstadosAplicacion.NoDefinido, CType(0, Comun.EstadosAplicacion))
        ' Screens that return one name and test another for the same record.
        Assert.Equal(Comun.EstadosAplicacion.Modificacion, Comun.EstadosAplicacion.Editar)
        Assert.Equal(Comun.EstadosAplicacion.campos_editable, Comun.EstadosAplicacion.Visualizando)
        ' ucCuenta and ucDiario receive EstadosAplicacion through EstadosCablin parameters, converted by number.
        Assert.Equal(EstadosCablin.Cargado, CType(Comun.EstadosAplicacion.Inicial, EstadosCablin))
        Assert.Equal(EstadosCablin.Modificacion, CType(Comun.EstadosAplicacion.Modificacion, EstadosCablin))
        Assert.Equal(EstadosCablin.Nuevo, CType(Comun.EstadosAplicacion.Nuevo, EstadosCablin))
        Assert.NotEqual(EstadosCablin.Cargado, EstadosCablin.Modificado)
        Assert.Equal(EstadosCablin.Nuevo, EstadosCablin.Añadiendo)
        For Each Nombre In [Enum].GetNames(GetType(EstadosCablin)).Where(Function(n) [Enum].IsDefined(GetType(Comun.EstadosAplicacion), n) AndAlso n <> "Modificado")
            Assert.Equal(CInt([Enum].Parse(GetType(EstadosCablin), Nombre)), CInt([Enum].Parse(GetType(Comun.EstadosAplicacion), Nombre)))
        Next
    End Sub

    <Fact>
    Public Sub ErroresValidacion_SeVanCuandoSuEditorValidaBien()
        ' ucCuenta keys its error "validando-"; ucDiario and ucRegistroEnt the item's NumeroObjeto, "0" for every editor.
        Dim l As New ListaErroresValidacion
        Dim Cuenta As New Object, Telefono As New Object, Email As New Object
        l.ValidaControl(Cuenta, New ErrorValidacion("validando-", Cuenta, "Solo se admiten numeros en el nº de cuenta", Nothing))
        l.ValidaControl(Cuenta, New ErrorValidacion("validando-", Cuenta, "Los nº de dígitos de la cuenta deben ser 10,4,3,2 o 1.", Nothing))
        Assert.Equal(1, l.Count)
        l.ValidaControl(Cuenta, Nothing)
        Assert.Equal(0, l.Count)
        ' Two editors under one key: the error stays until both validate without one.
        l.ValidaControl(Telefono, New ErrorValidacion("0", Telefono, "El teléfono no es válido", Nothing))
        l.ValidaControl(Email, New ErrorValidacion("0", Email, "El email no es válido", Nothing))
        l.ValidaControl(Telefono, Nothing)
        Assert.Equal("El email no es válido", l.Mensajes)
        l.ValidaControl(Email, Nothing)
        Assert.Equal(0, l.Count)
    End Sub

    <Fact>
    Public Sub IEnumerableAExcel_EscribeCabeceraYFilas()
        Dim xlsx = Varias.IEnumerableAExcel(Filas)
        Dim Zip As New ZipArchive(New MemoryStream(xlsx))
        Dim Hoja As String
        Using r As New StreamReader(Zip.GetEntry("xl/worksheets/sheet1.xml").Open())
            Hoja = r.ReadToEnd
        End Using
        Assert.NotNull(Zip.GetEntry("xl/workbook.xml"))
        Assert.Contains("<row><c t=""inlineStr""><is><t>idColegiado</t></is></c>", Hoja)
        Assert.Contains("<c><v>25</v></c><c><v>12.5</v></c><c t=""inlineStr""><is><t>García Pérez</t></is></c>", Hoja)
        Assert.Equal(4, Text.RegularExpressions.Regex.Matches(Hoja, "<row>").Count)
    End Sub

End Class
