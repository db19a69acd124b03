' Loads a document record into the edit control and binds every grid, combo and label on it to
' that record and its related data. EstableceDCPrincipal is the entry point. It fills the shared
' action list once, loads the document by its id, and applies state and participant defaults. It
' then binds the lookups and child collections and sets the DataContext last. EstableceISGrVarDlg
' and ObtieneDtosReduccionReforma run only in the edit branch and are called before the bindings
' that use their results.
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors.Settings
Imports tsl5
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core

Partial Public Class ucDocumento
    Inherits tsUserControl

    ''' <summary>
    ''' Returns Editar when an existing document is loaded. When FuerzaNuevo is set or there is no
    ''' id, nothing is loaded, oEstado keeps its initial value, and the bindings below use whatever
    ''' ra already holds.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim oEstado As Comun.EstadosAplicacion = Nothing

        ' Establece el año actual de los precios
        bdCOASVD.preciosreferencia.EstableceAñoPrecioActual()

        ' The action list is built only while the container's combo has no ItemsSource, so it is
        ' filled once and shared by later loads. The editor is preset to the first entry,
        ' NOTAPARALIZACION.
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim L As New List(Of Accion)

            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.NOTAPARALIZACION, .Descripcion = "AÑADE NUEVA NOTA PARALIZACIÓN DE VISADO (F9)"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.RESOLVERNOTAS, .Descripcion = "RESOLUCIÓN NOTAS DE VISADO (F10)"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.INFORMATIVA, .Descripcion = "AÑADE NUEVA NOTA INFORMATIVA (F11)"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.SELLAR, .Descripcion = "VISAR/REGISTRAR DOCUMENTO (F12)"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.ESTADOS, .Descripcion = "CAMBIAR ESTADO DEL DOCUMENTO"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.VERREGISTRO, .Descripcion = "VISUALIZAR DOCUMENTO SELLADO / REGISTRADO"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.REGDOCOTRAFECHA, .Descripcion = "REGISTRAR EL DOCUMENTO CON OTRA FECHA"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.NUEVOCALCULO, .Descripcion = "AÑADE NUEVO CALCULO DE COSTES"})
            L.Add(New Accion With {.idAccion = bdCOASVD.Documentos.eAcciones.USARDESDE, .Descripcion = "COPIA USOS DE OTRO DOCUMENTO (F7)"})

            ContenedorAplicacion.cbAcciones.ItemsSource = L
            ContenedorAplicacion.beAcciones.EditValue = L.First.idAccion

        End If

        If FuerzaNuevo OrElse Not _idDocumento.HasValue Then

        Else

            Dim dpd = _idDocumento.Value
            ' First throws if no row has this id, so the id must refer to an existing document.
            ra = bd.Documentos.First(Function(x) x.idDocumento = dpd)

            oEstado = Comun.EstadosAplicacion.Editar

            ' A document marked REGISTRADO that has no files from colegiados at all is put back to
            ' ENTRADA when it is opened.
            If Not ra.FicherosColegiados.Any AndAlso ra.idEstado = bdCOASVD.Documentos.eEstados.REGISTRADO Then
                ra.idEstado = bdCOASVD.Documentos.eEstados.ENTRADA
            End If

            EstableceISDocRef(Nothing)
            ' Establecemos la información de reducción por reforma
            DtosReduccionReforma = ObtieneDtosReduccionReforma()
            ' The list is rebuilt on each load because it adds the discount values that this
            ' document's calculations already use.
            cbDtoReduccionReforma.ItemsSource = DtosReduccionReforma

            'Copiar Intervinientes del expediente
            If ra.ArqInter.Count = 0 Then

                ' Candidates are the other documents of the same work that have a type and a non-null NRL.
                ' Each one is either a commission document with a non-empty NRL or a registration
                ' request. Or does not short-circuit, so both type codes are always read.
                Dim lCopiarExpedientes = ra.Trabajos.Documentos.Where(Function(d) d.idTipoDocumento.HasValue AndAlso
                                   d IsNot ra AndAlso d.NRL IsNot Nothing AndAlso
                                   (d.NRL <> "" AndAlso d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro")).OrderByDescending(Function(x) x.idDocumento).ToList

                ' Copying is gated only on ArqInter being empty. Colaboradores and Propiedades are
                ' copied with it, even if the document already has some. Only the candidate with
                ' the highest idDocumento is used as the source.
                If lCopiarExpedientes.Count > 0 Then

                    Dim DocOrigenIntervencion = lCopiarExpedientes.First

                    For Each Ai In DocOrigenIntervencion.ArqInter
                        ' Each participant is a new row that takes the source's values but carries
                        ' this document's idDocumento, so the source rows stay with their own
                        ' document.
                        Dim nA As New bdCOASVD.ArqInter
                        nA.idColegiado = Ai.idColegiado
                        nA.idDocumento = ra.idDocumento
                        nA.idSdad = Ai.idSdad
                        nA.idTipoIntervencion = Ai.idTipoIntervencion
                        nA.PorcentajeCOOSS = Ai.PorcentajeCOOSS
                        nA.PorcentajeDIREEJEC = Ai.PorcentajeDIREEJEC
                        nA.PorcentajeDIREOBRA = Ai.PorcentajeDIREOBRA
                        nA.PorcentajeESSEBSS = Ai.PorcentajeESSEBSS
                        nA.PorcentajeFUNICA = Ai.PorcentajeFUNICA
                        nA.PorcentajeIntervencion = Ai.PorcentajeIntervencion
                        nA.PorcentajePBASICO = Ai.PorcentajePBASICO
                        nA.PorcentajePEJECUCION = Ai.PorcentajePEJECUCION
                        nA.PorcentajePROYECTO = Ai.PorcentajePROYECTO
                        nA.TipoIntervencionHP = Ai.TipoIntervencionHP

                        ra.ArqInter.Add(nA)

                    Next

                    For Each Ai In DocOrigenIntervencion.Colaboradores

                        Dim nA As New bdCOASVD.Colaboradores
                        nA.DescripcionTrabajo = Ai.DescripcionTrabajo
                        nA.idDocumento = ra.idDocumento
                        nA.idEntidad = Ai.idEntidad

                        ra.Colaboradores.Add(nA)

                    Next

                    For Each Ai In DocOrigenIntervencion.Propiedades

                        Dim np As New bdCOASVD.Propiedades

                        np.idEntidad = Ai.idEntidad
                        np.Participacion = Ai.Participacion
                        np.idDocumento = ra.idDocumento

                        ra.Propiedades.Add(np)

                    Next

                End If

            End If
            EstableceISGrVarDlg()

        End If

        ' Location fields bind to the parent work, not to the document.
        tiLocalizacion.DataContext = ra.Trabajos

        ' Types that are not obsolete are listed, plus the one this document currently uses even
        ' if it is obsolete, so the stored value still has a matching entry to show.
        lTdoSOLDEREL = bd.tiposdocumentosSOLDEREL.Where(Function(x) x.Obsoleto = False OrElse x.idTipoDocumentosSOLDEREL = ra.idTipoDocumentoSOLDEREL).OrderBy(Function(x) x.Descripcion).ToList

        cbTipoDocumentoSOLDEREL.ItemsSource = lTdoSOLDEREL

        ' The breakdown column's combo settings share the same list and are assigned only when
        ' they exist.
        Dim cbTDCC As ComboBoxEditSettings = cbTipoDocumentoDesglose
        If cbTDCC IsNot Nothing Then
            cbTDCC.ItemsSource = lTdoSOLDEREL
        End If

        ' This grid and the next two get a new list from ToList, so rows added later to the
        ' underlying collections appear only after the next load.
        gcFras.ItemsSource = ra.facturasemitidas.OrderBy(Function(x) x.idFactura).ToList

        ' Only files that have been sent and not rejected are shown.
        gcficheroscolegiados.ItemsSource = ra.FicherosColegiados.Where(Function(x) x.FechaEnvio IsNot Nothing AndAlso x.FechaRechazo Is Nothing).ToList

        ' Only college files whose enumeration code is TFCOAS.DOCVIS are shown.
        gcFicherosColegio.ItemsSource = ra.FicherosColegio.Where(Function(x) x.Enumeraciones.Codigo = "TFCOAS.DOCVIS").ToList

        ' These grids bind straight to the document's collections, so rows added here, including
        ' participants copied above, are shown at once.
        gcArqInter.ItemsSource = ra.ArqInter

        gcPromotores.ItemsSource = ra.Propiedades
        gcNotasVisado.ItemsSource = ra.notasvisado


        gcColaboradores.ItemsSource = ra.Colaboradores

        gcHistoricoEstados.ItemsSource = ra.historicosestados

        gcArchivosAdjuntos.ItemsSource = ra.archivosadjuntos

        gcCalculos.ItemsSource = ra.calculoscostesvisado
        gcMinutas.ItemsSource = ra.minutas

        ' Each enum is turned into description/value pairs for its combo, with Nothing passed as
        ' the second argument.
        cbGrVar.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.CalculoCostesVisado.GradoReformaEnum), Nothing).ToList
        cbGrRefDSU.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.CalculoCostesVisado.GradoReformaDSUEnum), Nothing).ToList

        cbTipoVivienda.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.usosdesglosedocumentos.TipoViviendaEnum), Nothing).ToList

        ' Preparamos precios desplegable
        LpreciosConPadres = bd.preciosreferencia.OrderByDescending(Function(x) x.Anno).ThenBy(Function(x) x.CodigoDescripcion).ToList
        ' LpreciosConPadres keeps the group rows, newest year first and then by CodigoDescripcion.
        ' The combo gets only the rows where EsGrupo is False, in the same order.
        Lprecios = LpreciosConPadres.Where(Function(x) x.EsGrupo = False).ToList
        cbPrecio.ItemsSource = Lprecios

        ' Any work type other than TIPTRA.VISADO relabels the file number as a SOLDEREL registration
        ' number.
        If ra.Trabajos.Enumeraciones.Codigo <> "TIPTRA.VISADO" Then
            liExpedienteDoc.Label = "Nº Registro SOLDEREL:"
        End If

        gcOtrosDocumentos.ItemsSource = ra.DocumentosDelTrabajo
        gcAnulaciones.ItemsSource = ra.DocumentosQueAnula

        ' The DataContext is set after all ItemsSources, so the bound fields find their lookup
        ' lists already in place.
        Me.DataContext = ra

        ' The external viewer button starts disabled on every load.
        btVisualizarExt.IsEnabled = False

        Return oEstado

    End Function

    ''' <summary>
    ''' The dialog's list of degrees drops the entry whose value is 0. The complexity combo gets a
    ''' list holding 0 as its second argument, where the other calls pass Nothing.
    ''' </summary>
    Private Sub EstableceISGrVarDlg()
        Dim L = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.CalculoCostesVisado.GradoReformadoEnum), Nothing).ToList
        L = L.Where(Function(x) x.Valor <> 0).ToList

        cbGrVarDlg.ItemsSource = L

        Dim lIds = New List(Of Integer) From {0}
        cbGrComp.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.CalculoCostesVisado.GradoComplejidadEnum), lIds).ToList

    End Sub

    ''' <summary>
    ''' Returns the DERR group enumerations except id 0, plus one entry for each discount used by
    ''' this document's cost calculations that has no match in ValorNumerico1. A calculation with
    ''' 12.5 and no matching entry adds an unsaved item described as 12.50 % in the current
    ''' culture's number format. Added entries are checked too, so a repeated value is added once.
    ''' </summary>
    Private Function ObtieneDtosReduccionReforma() As List(Of bdCOASVD.Enumeraciones)

        Dim lRet = (From e In bd.Enumeraciones Where e.GruposEnumeraciones.Grupo = "DERR" AndAlso e.idEnumeracion <> 0).ToList

        For Each cc In ra.calculoscostesvisado.Where(Function(x) x.DtoReduccionReforma > 0.0)

            If cc.DtoReduccionReforma > 0 AndAlso Not lRet.Any(Function(a) a.ValorNumerico1 = cc.DtoReduccionReforma) Then
                lRet.Add(New bdCOASVD.Enumeraciones With {.ValorNumerico1 = cc.DtoReduccionReforma, .Descripcion = cc.DtoReduccionReforma.ToString("N2") & " %"})

            End If

        Next

        Return lRet
    End Function


End Class
