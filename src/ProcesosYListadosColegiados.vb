' Exports the association's active members to Access MDB files through ODBC, and records a request
' for claim letters about documents in the cash office. Each export has the user pick a target
' path and writes a stored template database to it. It then reads members and their expedients
' through the data context and inserts rows into the template's tables with positional "?"
' parameters. Any failed insert is wrapped and rethrown to the export's outer handler, which
' closes the splash screen, logs through ErrorNoControlado and shows the message. Rows already
' inserted stay in the file, since no transaction is used.
Imports System.Data.Odbc
Imports bdCOASVD
Imports InformesSOLDEREL
Imports tsl5.Extensiones
Imports bdCOASVD.Utilidades

''' <summary>
''' Holds only shared procedures, so callers use them without creating an instance; nothing is kept
''' between calls.
''' </summary>
Public Class ProcesosYListadosColegiados

    ''' <summary>
    ''' Builds the V3 exchange file: one PERSONAS, one COLEGIACIONES_ARQUITECTOS and one DATOS_CSCAE
    ''' row per member, an optional DOMICILIOS_ARQUITECTOS row, and one or two
    ''' HABILITACIONES_ARQUITECTOS rows through GeneraHabilitacionCSCAE.
    ''' </summary>
    Public Shared Sub GeneraMDBCSCAEV3()
        Dim d As New Microsoft.Win32.SaveFileDialog
        d.Filter = "Fichero MDB|*.mdb"
        d.DefaultExt = ".mdb"
        ' The connection is created outside the Try so that the outer Catch can still try to close
        ' it after a failure partway through the inserts.
        Dim con As New OdbcConnection

        ' ShowDialog returns a nullable Boolean. A cancelled or dismissed dialog evaluates as
        ' False, so nothing is written.
        If d.ShowDialog() Then
            Try
                Dim idTCO, idTINCOA1, idTINEXACAD, idTINETSA As Integer
                DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(, , )
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Generando fichero " & d.FileName)
                Dim c As COASVDEntities = NuevoContextoCOASVD(False, Nothing, Nothing)
                ' First throws if no template has this code. That happens before WriteAllBytes, so
                ' a missing template leaves no file behind. Otherwise any existing file at the
                ' chosen path is overwritten with the template bytes.
                Dim PLT As Byte() = c.plantillas.First(Function(x) x.Codigo = "CSCAEV3.MDB").Ficheros.Fichero
                System.IO.File.WriteAllBytes(d.FileName, PLT)
                ' Each enumeration code is resolved to its id once, before the loop. A missing
                ' code makes First throw, and that aborts the whole export through the outer
                ' Catch.
                idTCO = c.Enumeraciones.First(Function(x) x.Codigo = "TIPCOL.RE").idEnumeracion
                idTINCOA1 = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.COA1").idEnumeracion
                idTINEXACAD = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.EXACAD").idEnumeracion
                idTINETSA = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.ETSA").idEnumeracion
                Dim idTINESP As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.ESP").idEnumeracion
                Dim idTallerTesis As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "COR.SE").idEnumeracion
                Dim idCBAIParcela As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "CBA.IP").idEnumeracion
                Dim idCBAFuncionario As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "CBA.F").idEnumeracion
                Dim TDCO = c.Enumeraciones.Where(Function(x) x.Codigo.StartsWith("TDCO.")).ToList()
                Dim TD = c.Enumeraciones.Where(Function(x) x.Codigo.StartsWith("TD.")).ToList()
                Dim idCorreoMail As Integer = c.Enumeraciones.FirstOrDefault(Function(x) x.Codigo = "COR.SE").idEnumeracion
                ' Only members with no FechaBaja, of the TIPCOL.RE type and whose
                ' idColegioResidencia equals idCorreoMail are exported. The Include calls load
                ' each member's expedients with the query, so the later filters on
                ' expedientescolegiados run in memory.
                Dim L = (From x In c.Colegiados.Include("expedientescolegiados").Include("Enumeraciones9")
                    Where x.FechaBaja Is Nothing AndAlso x.idTipoColegiado = idTCO AndAlso
                      x.idColegioResidencia = idCorreoMail
                    Select x).ToList()
                Dim dd As New DataSet

                ' The connection string points the Access ODBC driver at the template file just
                ' written, so every insert below goes into that copy.
                con.ConnectionString = "Driver={Microsoft Access Driver (*.mdb, *.accdb)}; Dbq=" & d.FileName & "; Uid = Admin; Pwd=; "
                con.Open()
                Dim nItem As Integer = 0
                For Each ct In L
                    nItem += 1
                    ' Progress shows the 1-based position against the list size, for example
                    ' "Copiando datos de colegiados 3 de 120".
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Copiando datos de colegiados " & nItem.ToString() & " de " & L.Count.ToString())
                    Dim fa As Date
                    Try
                        Using cmd = con.CreateCommand()
                            ' ODBC binds "?" placeholders by the order in which parameters are
                            ' added, not by their @names. The AddWithValue calls therefore have to
                            ' follow the column list exactly.
                            cmd.CommandText = "INSERT INTO PERSONAS (NIF" &
                                ",APELLIDOS" &
                                ",NOMBRE" &
                                ",ARQUITECTO" &
                                ",FECHA_NACIMIENTO" &
                                ",LUGAR_NACIMIENTO" &
                                ",NACIONALIDAD" &
                                ",SEXO" &
                                ",TELEFONO_MOVIL" &
                                ",EMAIL" &
                                ",URL" &
                                ",TELEFONO_MOVIL_PUB" &
                                ",EMAIL_PUB" &
                                ",WWW_PUB" &
                                ") values " &
                                "(?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                            cmd.Parameters.AddWithValue("@NIF", ct.NIF)
                            cmd.Parameters.AddWithValue("@APELLIDOS", ct.Apellidos)
                            cmd.Parameters.AddWithValue("@NOMBRE", ct.Nombre)
                            cmd.Parameters.AddWithValue("@ARQUITECTO", True)
                            cmd.Parameters.AddWithValue("@FECHA_NACIMIENTO", ct.FechaNacimiento)
                            cmd.Parameters.AddWithValue("@LUGAR_NACIMIENTO", ct.LugarNacimiento.NothingAVacio().Trim())
                            ' NACIONALIDAD receives CodigoPaisCSCAE passed through Acortar(3), or
                            ' NULL when the code comes out empty.
                            cmd.Parameters.AddWithValue("@NACIONALIDAD", If(ct.CodigoPaisCSCAE.NothingAVacio() <> "", ct.CodigoPaisCSCAE.Acortar(3), DBNull.Value))
                            ' Sexo equal to 1 maps to "H". Every other value, including an unset
                            ' one, maps to "V".
                            cmd.Parameters.AddWithValue("@SEXO", If(ct.Sexo = 1, "H", "V"))
                            cmd.Parameters.AddWithValue("@TELEFONO_MOVIL", ct.TelefonoMovil)
                            cmd.Parameters.AddWithValue("@EMAIL", ct.EMail.NothingAVacio())
                            cmd.Parameters.AddWithValue("@URL", ct.PaginaWeb.NothingAVacio())
                            cmd.Parameters.AddWithValue("@TELEFONO_MOVIL_PUB", ct.TelefonoMovil_Publico)
                            cmd.Parameters.AddWithValue("@EMAIL_PUB", ct.Email_Público)
                            cmd.Parameters.AddWithValue("@WWW_PUB", True)
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        ' Wrapping keeps the original exception as InnerException and reuses its
                        ' message. The outer Catch then shows that message and abandons the
                        ' remaining members.
                        Throw New Exception(ex.Message, ex)
                    End Try
                    ' The registration date prefers FechaAltaDefinitiva and falls back to
                    ' FechaAltaProvisional. It is reused as FECHA_SITUACION and as the default
                    ' habilitation date further down.
                    fa = If(ct.FechaAltaDefinitiva, ct.FechaAltaProvisional)
                    Try
                        Using cmd = con.CreateCommand()
                            cmd.CommandText = "INSERT INTO COLEGIACIONES_ARQUITECTOS (NIF" &
                                ",COA_RESIDENCIA" &
                                ",NUMERO_COLEGIACION" &
                                ",CODIGO_SITUACION" &
                                ",DELEGACION" &
                                ",AL_SERVICIO_ADMINISTRACION" &
                                ",FECHA_SITUACION" &
                                ",NUMERO_COLEGIADO" &
                                ",OBSERVACIONES" &
                                ") values " &
                                "(?,?,?,?,?,?,?,?,?)"
                            cmd.Parameters.AddWithValue("@NIF", ct.NIF)
                            cmd.Parameters.AddWithValue("@COA_RESIDENCIA", "41")
                            ' An empty NumeroConsejo is sent as 0. Otherwise CInt converts it, so
                            ' "1234" becomes 1234, and a non-numeric value throws and aborts the
                            ' export.
                            cmd.Parameters.AddWithValue("@NUMERO_COLEGIACION", If(ct.NumeroConsejo.NothingAVacio() = "", 0, CInt(ct.NumeroConsejo)))
                            cmd.Parameters.AddWithValue("@CODIGO_SITUACION", "01")   'ALTA
                            cmd.Parameters.AddWithValue("@DELEGACION", DBNull.Value)
                            cmd.Parameters.AddWithValue("@AL_SERVICIO_ADMINISTRACION", False)
                            cmd.Parameters.AddWithValue("@FECHA_SITUACION", fa)
                            cmd.Parameters.AddWithValue("@NUMERO_COLEGIADO", ct.NumeroColegiado)
                            cmd.Parameters.AddWithValue("@OBSERVACIONES", "")
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        Throw New Exception(ex.Message, ex)
                    End Try
                    ' Only the domicile of type ESTCOR is exported, with ORDEN fixed at 1. Members
                    ' without one get no DOMICILIOS_ARQUITECTOS row.
                    Dim d1 As DatosDomicilio = ct.ObtieneDomicilio("ESTCOR", True)
                    If d1 IsNot Nothing Then
                        Try
                            Using cmd = con.CreateCommand()
                                cmd.CommandText = "INSERT INTO DOMICILIOS_ARQUITECTOS (NIF" &
                                ",ORDEN" &
                                ",TIPO_VIA" &
                                ",DIRECCION" &
                                ",NUMERO" &
                                ",PISO_Y_OTROS" &
                                ",POBLACION" &
                                ",TELEFONO" &
                                ",FAX" &
                                ",CORRESPONDENCIA" &
                                ",DOMICILIO_PUBLICO" &
                                ",TELEFONO_PUBLICO" &
                                ",FAX_PUBLICO" &
                                ",CODIGO_PROVINCIA" &
                                ",CODIGO_PAIS" &
                                ") values " &
                                "(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                cmd.Parameters.AddWithValue("@NIF", ct.NIF)
                                cmd.Parameters.AddWithValue("@ORDEN", 1)
                                cmd.Parameters.AddWithValue("@TIPO_VIA", d1.TipoDomicilio)
                                cmd.Parameters.AddWithValue("@DIRECCION", d1.Domicilio)
                                cmd.Parameters.AddWithValue("@NUMERO", "")   'no hay numero en domicilio direcciones
                                cmd.Parameters.AddWithValue("@PISO_Y_OTROS", "")
                                cmd.Parameters.AddWithValue("@CODIGO_POSTAL", If(d1.Nacion.NothingAVacio() <> "ESPAÑA" AndAlso d1.Nacion.NothingAVacio() <> "", DBNull.Value, d1.CodigoPostal))
                                cmd.Parameters.AddWithValue("@TELEFONO", If(d1.Telefono1.NothingAVacio() <> "", d1.Telefono1, DBNull.Value))
                                cmd.Parameters.AddWithValue("@FAX", If(d1.Telefono2.NothingAVacio() <> "", d1.Telefono2, DBNull.Value))
                                cmd.Parameters.AddWithValue("@CORRESPONDENCIA", True)  'despacho siempre correspondencia
                                cmd.Parameters.AddWithValue("@DOMICILIO_PUBLICO", ct.Domicilio_Público)
                                cmd.Parameters.AddWithValue("@TELEFONO_PUBLICO", ct.Telefono1_Público)
                                cmd.Parameters.AddWithValue("@FAX_PUBLICO", ct.Telefono2_Público)
                                ' Province and country are filled in only for a 5-character
                                ' postcode whose Nacion is blank or "ESPAÑA". The province is then
                                ' the first two characters of the postcode, so "41001" gives "41".
                                ' Any other case sends NULL for both.
                                If d1.CodigoPostal.NothingAVacio.Length = 5 AndAlso (d1.Nacion.NothingAVacio = "" OrElse d1.Nacion = "ESPAÑA") Then
                                    cmd.Parameters.AddWithValue("@CODIGO_PROVINCIA", d1.CodigoPostal.Substring(0, 2))
                                    cmd.Parameters.AddWithValue("@CODIGO_PAIS", "724")
                                Else
                                    cmd.Parameters.AddWithValue("@CODIGO_PROVINCIA", DBNull.Value)
                                    cmd.Parameters.AddWithValue("@CODIGO_PAIS", DBNull.Value)
                                End If
                                cmd.Parameters.AddWithValue("@CODIGO_PROVINCIA", If(d1.Nacion.NothingAVacio() <> "ESPAÑA" AndAlso d1.Nacion.NothingAVacio() <> "" OrElse d1.CodigoPostal.NothingAVacio().Length <> 5, DBNull.Value, d1.CodigoPostal.Substring(0, 2)))
                                cmd.Parameters.AddWithValue("@CODIGO_PAIS", If(d1.Nacion.NothingAVacio() <> "ESPAÑA" AndAlso d1.Nacion.NothingAVacio() <> "", DBNull.Value, "724"))
                                cmd.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            Throw New Exception(ex.Message, ex)
                        End Try

                    End If

                    ' The school is taken from the most recent expedient of type TIN.EXACAD with
                    ' subtype TIN.ETSA. When there is none, the description is treated as empty.
                    Dim ef = ct.expedientescolegiados.Where(Function(x) x.idTipo = idTINEXACAD AndAlso x.idSubtipo IsNot Nothing AndAlso x.idSubtipo = idTINETSA).OrderByDescending(Function(x) x.Fecha).FirstOrDefault()
                    Dim CSCAE_EscuelaFinal As String = If(ef Is Nothing, "", ef.Descripcion)
                    Try

                        Using cmd = con.CreateCommand()
                            cmd.CommandText = "INSERT INTO DATOS_CSCAE (NIF" &
                                ",NUMERO_REGISTRO" &
                                ",FECHA_OBTENCION_TITULO" &
                                ",CODIGO_ESCUELA" &
                                ") values " &
                                "(?,?,?,?)"
                            cmd.Parameters.AddWithValue("@NIF", ct.NIF)
                            cmd.Parameters.AddWithValue("@NUMERO_REGISTRO", ct.NumeroColegiado)
                            cmd.Parameters.AddWithValue("@FECHA_OBTENCION_TITULO", If(ct.FechaTitulacion Is Nothing, DBNull.Value, ct.FechaTitulacion.Value))
                            ' The comparison uses ToUpper, so any casing of "ETSA DE SEVILLA"
                            ' yields school code 36. Every other description, including an empty
                            ' one, is sent as NULL.
                            cmd.Parameters.AddWithValue("@CODIGO_ESCUELA", If(CSCAE_EscuelaFinal.ToUpper() = "ETSA DE SEVILLA", 36, DBNull.Value))
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        Throw New Exception(ex.Message, ex)
                    End Try
                    Dim TINSusp = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.SUSPEN").idEnumeracion
                    ' The member counts as suspended when a TIN.SUSPEN expedient has a Fecha no
                    ' later than today and a FechaFin no earlier than today.
                    Dim ee = ct.expedientescolegiados.FirstOrDefault(Function(x) x.idTipo = TINSusp AndAlso x.Fecha <= Today AndAlso x.FechaFin >= Today)
                    If ee IsNot Nothing Then


                        ' A suspension produces two habilitation rows: not habilitated from the
                        ' suspension start, then habilitated again from the day after it ends. A
                        ' suspension ending on day D gives rows dated at its start and at D+1.
                        GeneraHabilitacionCSCAE(con, ct, False, ee.Fecha.Value)
                        GeneraHabilitacionCSCAE(con, ct, True, ee.FechaFin.Value.AddDays(1))
                    Else
                        ' Habilitation is granted only when the member is not a civil servant and
                        ' has no retirement, leave, or leave-request date. The leave cause must
                        ' also be unset or one of CBA.IP and CBA.F.
                        Dim CrearColAlta As Boolean = Not ct.EsFuncionario AndAlso ct.FechaJubilacion Is Nothing AndAlso
                        ct.FechaBaja Is Nothing AndAlso ct.FechaSolicitudBaja Is Nothing AndAlso (ct.idCausaBaja Is Nothing OrElse ct.idCausaBaja = idCBAIParcela OrElse ct.idCausaBaja = idCBAFuncionario)
                        ' The habilitation date is the newest TIN.COA1 expedient date. When that
                        ' expedient is missing, or its date is Nothing, the registration date fa
                        ' is used instead.
                        Dim EExped = ct.expedientescolegiados.Where(Function(x) x.idTipo = idTINCOA1).OrderByDescending(Function(x) x.Fecha).FirstOrDefault()
                        Dim FechaHab As Date? = EExped?.Fecha
                        If FechaHab Is Nothing Then FechaHab = fa
                        GeneraHabilitacionCSCAE(con, ct, CrearColAlta, FechaHab)
                    End If

                Next

                ' Closing the splash screen before showing the message box stops the splash from
                ' covering the completion notice.
                con.Close()
                DevExpress.Xpf.Core.DXSplashScreen.Close()
                DevExpress.Xpf.Core.DXMessageBox.Show("Creación del fichero " & d.FileName & " completada.", "Atención")
            Catch ex As Exception
                ' Closing is attempted inside its own Try so that a failure to close cannot hide
                ' the original exception being reported.
                Try
                    con.Close()
                Catch

                End Try
                If (DevExpress.Xpf.Core.DXSplashScreen.IsActive) Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                ErrorNoControlado("GeneraMDBCSCAE3", ex, Nothing)
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error en GeneraMDBCSCAE3")
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Inserts one HABILITACIONES_ARQUITECTOS row for a member. The caller must pass an open
    ''' connection to the generated file. CODIGO_SITUACION is always "01" and COA_RESIDENCIA is
    ''' always "41", whatever Habilitado is.
    ''' </summary>
    Private Shared Sub GeneraHabilitacionCSCAE(mdb As OdbcConnection, c As Colegiados, Habilitado As Boolean, Fecha As Date)
        Try
            Using cmd = mdb.CreateCommand()
                cmd.CommandText = "INSERT INTO HABILITACIONES_ARQUITECTOS (NIF" &
                                ",COA_RESIDENCIA" &
                                ",NUMERO_COLEGIACION" &
                                ",CODIGO_SITUACION" &
                                ",FECHA" &
                                ",HABILITADO_EJERCICIO_PROFESIONAL" &
                                ",OBSERVACIONES" &
                                ") values " &
                                "(?,?,?,?,?,?,?)"
                cmd.Parameters.AddWithValue("@NIF", c.NIF)
                cmd.Parameters.AddWithValue("@COA_RESIDENCIA", "41")
                ' This is the same NumeroConsejo rule as COLEGIACIONES_ARQUITECTOS: empty becomes
                ' 0 and anything else goes through CInt. A non-numeric value throws, and the
                ' wrapper at the end of this method rethrows it to the caller.
                cmd.Parameters.AddWithValue("@NUMERO_COLEGIACION", If(c.NumeroConsejo.NothingAVacio() = "", 0, CInt(c.NumeroConsejo)))
                cmd.Parameters.AddWithValue("@CODIGO_SITUACION", "01")
                cmd.Parameters.AddWithValue("@FECHA", Fecha)
                cmd.Parameters.AddWithValue("@HABILITADO_EJERCICIO_PROFESIONAL", Habilitado)
                cmd.Parameters.AddWithValue("@OBSERVACIONES", "")
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Rethrowing wraps the error so that GeneraMDBCSCAEV3's outer Catch receives it and
            ' stops the export.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the older-format file from the "CSCAE.MDB" template in three passes over the data:
    ''' the colegiados table, then the domicilios table for the same members, then sociedades. These
    ''' inserts have no per-statement wrapper, so any error goes straight to the outer Catch.
    ''' </summary>
    Public Shared Sub GeneraMDBCSCAE()
        Dim d As New Microsoft.Win32.SaveFileDialog
        d.Filter = "Fichero MDB|*.mdb"
        d.DefaultExt = ".mdb"
        If d.ShowDialog() Then
            Try
                Dim idTCO, idTINCOA1, idTINEXACAD, idTINETSA As Integer
                DevExpress.Xpf.Core.DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(, , )
                DevExpress.Xpf.Core.DXSplashScreen.SetState("Generando fichero " & d.FileName)
                Dim c As COASVDEntities = NuevoContextoCOASVD(False, Nothing, Nothing)
                Dim PLT As Byte() = c.plantillas.First(Function(x) x.Codigo = "CSCAE.MDB").Ficheros.Fichero
                System.IO.File.WriteAllBytes(d.FileName, PLT)
                idTCO = c.Enumeraciones.First(Function(x) x.Codigo = "TIPCOL.RE").idEnumeracion
                idTINCOA1 = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.COA1").idEnumeracion
                idTINEXACAD = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.EXACAD").idEnumeracion
                idTINETSA = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.ETSA").idEnumeracion
                Dim idTINESP As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "TIN.ESP").idEnumeracion
                Dim idTallerTesis As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "COR.SE").idEnumeracion
                Dim idCBAIParcela As Integer = c.Enumeraciones.First(Function(x) x.Codigo = "CBA.IP").idEnumeracion
                Dim TDCO = c.Enumeraciones.Where(Function(x) x.Codigo.StartsWith("TDCO.")).ToList()
                Dim TD = c.Enumeraciones.Where(Function(x) x.Codigo.StartsWith("TD.")).ToList()
                ' Unlike the V3 export, members are selected by ProvinciaResidencia equal to
                ' "SEVILLA" rather than by residence college.
                Dim L = (From x In c.Colegiados.Include("expedientescolegiados")
                    Where x.FechaBaja Is Nothing AndAlso x.idTipoColegiado = idTCO AndAlso
                      x.ProvinciaResidencia = "SEVILLA"
                    Select x).ToList()
                Dim dd As New DataSet

                Dim con As New OdbcConnection
                con.ConnectionString = "Driver={Microsoft Access Driver (*.mdb, *.accdb)}; Dbq=" & d.FileName & "; Uid = Admin; Pwd=; "
                con.Open()
                Dim nItem As Integer = 0
                For Each ct In L
                    nItem += 1
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Copiando datos de colegiados " & nItem.ToString() & " de " & L.Count.ToString())
                    ' The newest TIN.COA1 expedient date is kept in FechaJubilacion and is later
                    ' written as f_colegiacion, or as NULL when no such expedient exists.
                    Dim dtJubi = ct.expedientescolegiados.Where(Function(x) x.idTipo = idTINCOA1).OrderByDescending(Function(x) x.Fecha).FirstOrDefault()
                    Dim FechaJubilacion As Date? = If(dtJubi Is Nothing, Nothing, dtJubi.Fecha)
                    Dim fa As Date
                    fa = If(ct.FechaAltaDefinitiva, ct.FechaAltaProvisional)
                    Dim fa1 As String = fa.ToString("dd/MM/yyyy")
                    Dim fb1 = If(ct.FechaBaja Is Nothing, "", ct.FechaBaja.Value.ToString("dd/MM/yyyy"))
                    Dim fn1 = If(ct.FechaNacimiento Is Nothing, "", ct.FechaNacimiento.Value.ToString("dd/MM/yyyy"))
                    ' Correspondence is "PR" when the member has an ESTCOR domicile and "PA"
                    ' otherwise.
                    Dim dp As String = "PA"
                    Dim desp As DatosDomicilio = ct.ObtieneDomicilio("ESTCOR", True)
                    If desp IsNot Nothing Then dp = "PR"
                    ' An address that fails EsEmailValido is exported as an empty string rather
                    ' than as NULL.
                    Dim email1 As String = If(ct.Email.EsEmailValido(), ct.Email, "")
                    Dim obra As expedientescolegiados = ct.expedientescolegiados.Where(Function(x) x.idTipo = idTINEXACAD AndAlso x.idSubtipo IsNot Nothing AndAlso x.idSubtipo = idTINETSA).OrderByDescending(Function(x) x.Fecha).FirstOrDefault()
                    Dim esc1 As String = If(obra Is Nothing, "", obra.Descripcion)
                    ' The title denomination comes from the newest TIN.EXACAD expedient with
                    ' subtype TIN.ESP, in the same way as the school taken from the ETSA subtype
                    ' just above.
                    Dim t2 = ct.expedientescolegiados.Where(Function(x) x.idTipo = idTINEXACAD AndAlso x.idSubtipo IsNot Nothing AndAlso x.idSubtipo = idTINESP).OrderByDescending(Function(x) x.Fecha).FirstOrDefault()
                    Dim dtit As String = If(t2 Is Nothing, "", t2.Descripcion)

                    Dim td_pub As String = "PA"
                    ' Reflection reads idTipoDireccion1 through idTipoDireccion4, so the member
                    ' type must expose all four properties. Each id set there must exist in TDCO,
                    ' or First throws. The code's second dot-separated segment is the address
                    ' type, so "TDCO.XYZ" gives "XYZ".
                    For i1 = 1 To 4
                        Dim idTd As Integer? = CType(ct.GetType().GetProperty("idTipoDireccion" & i1.ToString()).GetValue(ct, Nothing), Integer?)
                        Dim t = If(idTd Is Nothing, "", TDCO.First(Function(x) x.idEnumeracion = idTd).Codigo.Split("."c)(1))
                        ' The first address type not starting with "PAR" marks the public domicile
                        ' as "PR" and ends the scan. When every slot is empty or starts with
                        ' "PAR", the value stays "PA".
                        If t <> "" AndAlso Not t.StartsWith("PAR") Then
                            td_pub = "PR"
                            Exit For
                        End If
                    Next


                    Using cmd = con.CreateCommand()
                        cmd.CommandText = "INSERT INTO colegiados (" &
                            "id_Colegiado" &
                            ",n_consejo" &
                            ",nif" &
                            ",apellidos" &
                            ",nombre" &
                            ",tipo_persona" &
                            ",colegio" &
                            ",demarcacion" &
                            ",n_colegiado" &
                            ",f_colegiacion" &
                            ",situacion" &
                            ",f_alta" &
                            ",f_baja" &
                            ",sexo" &
                            ",f_nacimiento" &
                            ",cons_lugar_nacimiento" &
                            ",cons_nacionalidad" &
                            ",correspondencia" &
                            ",email" &
                            ",cons_escuela_final" &
                            ",f_titulacion" &
                            ",cons_denominacion_titulo" &
                            ",cons_uni_procedencia" &
                            ",f_tituloue" &
                            ",cons_circunst_habilitacion" &
                            ",tipo_dom_pub" &
                            ",telefono_pub" &
                            ",domicilio_pub" &
                            ",DesColegio" &
                            ") values " &
                            "(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                        ' id_Colegiado is "41" followed by the NIF. The domicilios pass builds the
                        ' same key, which is what links each domicile row to its member row.
                        cmd.Parameters.AddWithValue("@id_Colegiado", "41" & ct.NIF)
                        cmd.Parameters.AddWithValue("@n_consejo", ct.NumeroConsejo.NothingAVacio())
                        cmd.Parameters.AddWithValue("@nif", ct.NIF)
                        cmd.Parameters.AddWithValue("@apellidos", ct.Apellidos)
                        cmd.Parameters.AddWithValue("@nombre", ct.Nombre)
                        cmd.Parameters.AddWithValue("@tipo_persona", "P")  'ARQUITECTO
                        cmd.Parameters.AddWithValue("@colegio", "41")
                        cmd.Parameters.AddWithValue("@demarcacion", "SEVILLA")
                        cmd.Parameters.AddWithValue("@n_colegiado", ct.NumeroColegiado)
                        If FechaJubilacion IsNot Nothing Then
                            cmd.Parameters.AddWithValue("@f_colegiacion", FechaJubilacion)
                        Else
                            cmd.Parameters.AddWithValue("@f_colegiacion", DBNull.Value)
                        End If
                        ' The existing ALTA/BAJA comment applies here. This condition matches the
                        ' V3 habilitation rule, except that leave cause CBA.F is not accepted. The
                        ' same test decides the "S"/"N" flag in cons_circunst_habilitacion below.
                        cmd.Parameters.AddWithValue("@situacion", If(Not ct.EsFuncionario AndAlso ct.FechaJubilacion Is Nothing AndAlso
                    ct.FechaBaja Is Nothing AndAlso ct.FechaSolicitudBaja Is Nothing AndAlso (ct.idCausaBaja Is Nothing OrElse ct.idCausaBaja = idCBAIParcela), "01", "11"))  'ALTA", BAJA'
                        cmd.Parameters.AddWithValue("@f_alta", fa)
                        If ct.FechaBaja IsNot Nothing Then
                            cmd.Parameters.AddWithValue("@f_baja", ct.FechaBaja)
                        Else
                            cmd.Parameters.AddWithValue("@f_baja", DBNull.Value)
                        End If
                        cmd.Parameters.AddWithValue("@sexo", If(ct.Sexo = 1, "H", "V"))
                        cmd.Parameters.AddWithValue("@f_nacimiento", ct.FechaNacimiento)
                        cmd.Parameters.AddWithValue("@cons_lugar_nacimiento", ct.LugarNacimiento.NothingAVacio().Trim())
                        cmd.Parameters.AddWithValue("@cons_nacionalidad", ct.Nacion.Acortar(10))
                        cmd.Parameters.AddWithValue("@correspondencia", dp)
                        cmd.Parameters.AddWithValue("@email", email1)
                        cmd.Parameters.AddWithValue("@cons_escuela_final", esc1)
                        If ct.FechaTitulacion IsNot Nothing Then
                            cmd.Parameters.AddWithValue("@f_titulacion", ct.FechaTitulacion)
                        Else
                            cmd.Parameters.AddWithValue("@f_titulacion", DBNull.Value)
                        End If

                        cmd.Parameters.AddWithValue("@cons_denominacion_titulo", dtit)
                        ' The school description esc1 fills both cons_escuela_final and
                        ' cons_uni_procedencia. FechaTitulacion likewise fills both f_titulacion
                        ' and f_tituloue.
                        cmd.Parameters.AddWithValue("@cons_uni_procedencia", esc1)
                        If ct.FechaTitulacion IsNot Nothing Then
                            cmd.Parameters.AddWithValue("@f_tituloue", ct.FechaTitulacion)
                        Else
                            cmd.Parameters.AddWithValue("@f_tituloue", DBNull.Value)
                        End If
                        cmd.Parameters.AddWithValue("@cons_circunst_habilitacion", If(Not ct.EsFuncionario AndAlso ct.FechaJubilacion Is Nothing AndAlso
                    ct.FechaBaja Is Nothing AndAlso ct.FechaSolicitudBaja Is Nothing AndAlso (ct.idCausaBaja Is Nothing OrElse ct.idCausaBaja = idCBAIParcela), "S", "N"))
                        cmd.Parameters.AddWithValue("@tipo_dom_pub", td_pub)
                        ' Domicilio_Público alone drives both telefono_pub and domicilio_pub, so
                        ' the two columns always carry the same "S" or "N".
                        Dim tel1 As String = "N" : If ct.Domicilio_Público Then tel1 = "S"
                        cmd.Parameters.AddWithValue("@telefono_pub", tel1)
                        cmd.Parameters.AddWithValue("@domicilio_pub", tel1)
                        cmd.Parameters.AddWithValue("@DesColegio", "SEVILLA")
                        cmd.ExecuteNonQuery()
                    End Using

                Next

                Dim n As Integer = 0
                ' The second pass runs only after every member row exists and repeats the
                ' four-slot scan. It writes one domicilios row for each slot that has a type, so a
                ' member can get between zero and four rows.
                For Each ct In L
                    n += 1
                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Copiando direcciones de colegiados " & n.ToString() & " de " & L.Count.ToString())
                    For i1 = 1 To 4
                        Dim idTd As Integer? = CType(ct.GetType().GetProperty("idTipoDireccion" & i1.ToString()).GetValue(ct, Nothing), Integer?)
                        Dim t = If(idTd Is Nothing, "", TDCO.First(Function(x) x.idEnumeracion = idTd).Codigo.Split("."c)(1))
                        If t <> "" Then
                            ' Here the domicile is fetched by the slot's type code with False as
                            ' the second argument, whereas the correspondence lookup above passes
                            ' True.
                            Dim dia As DatosDomicilio = ct.ObtieneDomicilio(t, False)
                            Using cmd = con.CreateCommand()
                                cmd.CommandText = "INSERT INTO domicilios (id_Colegiado,tipo_via,nom_via,cod_prov,cp,tel,fax,particular,profesional,poblacion) values (?,?,?,?,?,?,?,?,?,?)"
                                cmd.Parameters.AddWithValue("@id_Colegiado", "41" & ct.NIF)
                                cmd.Parameters.AddWithValue("@tipo_via", dia.TipoDomicilio)
                                cmd.Parameters.AddWithValue("@nom_via", dia.Domicilio)
                                cmd.Parameters.AddWithValue("@cod_prov", dia.CodigoPostal.NothingAVacio().Acortar(2))
                                cmd.Parameters.AddWithValue("@cp", dia.CodigoPostal.NothingAVacio)
                                cmd.Parameters.AddWithValue("@tel", dia.Telefono1.NothingAVacio)
                                cmd.Parameters.AddWithValue("@fax", dia.Telefono2.NothingAVacio)
                                ' Address types starting with "PAR" are flagged as particular. All
                                ' others are flagged as profesional, so each row has exactly one
                                ' of the two set to "S".
                                cmd.Parameters.AddWithValue("@particular", If(t.StartsWith("PAR"), "S", "N")) 'S/N
                                cmd.Parameters.AddWithValue("@profesional", If(t.StartsWith("PAR"), "N", "S")) 'S/N
                                cmd.Parameters.AddWithValue("@poblacion", dia.Poblacion.NothingAVacio)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                Next

                ' Societies are filtered on Baja and on a residence college equal to
                ' idTallerTesis. Include loads Asociados for the partner list built below.
                Dim Lsoc = (From x In c.Sociedades.Include("Asociados")
                    Where x.Baja = Nothing AndAlso x.idColegioResidencia <> Nothing AndAlso
                      x.idColegioResidencia = idTallerTesis
                    Select x).ToList()

                n = 0
                For Each e In Lsoc
                    n += 1
                    Dim sc As Sociedades = e

                    DevExpress.Xpf.Core.DXSplashScreen.SetState("Copiando datos de sociedades " & n.ToString() & " de " & Lsoc.Count.ToString())
                    ' Partners that are members are listed first as "RazonSocial**NIF", then
                    ' partners that are entities as "RazonSocial**CIF". The entries are joined
                    ' with "##", so two partners give "A**X1##B**X2", which is then passed through
                    ' Acortar(200).
                    Dim socios As List(Of String) = e.Asociados.Where(Function(x) x.idColegiado IsNot Nothing).Select(Function(x) x.Colegiados.RazonSocial & "**" & x.Colegiados.NIF).ToList()
                    socios.AddRange(e.Asociados.Where(Function(x) x.idColegiado Is Nothing).Select(Function(x) x.Entidades.RazonSocial & "**" & x.Entidades.CIF).ToList())
                    Dim soc = String.Join("##", socios).Acortar(200)
                    Dim fa As Date = If(sc.AltaDefinitiva, sc.AltaProvisional)
                    ' When a domicile type is set, the second segment of its TD code is prefixed
                    ' to the street. A code "TD.XX" with Domicilio "Main 1" gives "XX Main 1".
                    ' Without a type, only Domicilio is used.
                    Dim est As String = If(sc.idTipoDomicilio IsNot Nothing, TD.First(Function(x) x.idEnumeracion = sc.idTipoDomicilio).Codigo.Split("."c)(1) & " " & sc.Domicilio, sc.Domicilio)
                    Using cmd = con.CreateCommand()
                        cmd.CommandText = "INSERT INTO sociedades (denominacion,domicilio_social,poblacion,provincia,c_postal,telefono,fax,email,socios,N_Inscripcion,Fecha,colegio,descolegio) values (?,?,?,?,?,?,?,?,?,?,?,?,?)"

                        cmd.Parameters.AddWithValue("@denominacion", sc.RazonSocial)
                        cmd.Parameters.AddWithValue("@domicilio_social", est)
                        cmd.Parameters.AddWithValue("@poblacion", sc.Poblacion)
                        cmd.Parameters.AddWithValue("@provincia", sc.Provincia)
                        cmd.Parameters.AddWithValue("@c_postal", sc.CodigoPostal)
                        ' An empty phone or fax is stored as NULL. The e-mail, by contrast, falls
                        ' back to an empty string when it fails EsEmailValido.
                        cmd.Parameters.AddWithValue("@telefono", If(sc.Telefono1.NothingAVacio() = "", DBNull.Value, sc.Telefono1.NothingAVacio()))
                        cmd.Parameters.AddWithValue("@fax", If(sc.Telefono2.NothingAVacio() = "", DBNull.Value, sc.Telefono2.NothingAVacio()))
                        cmd.Parameters.AddWithValue("@email", If(sc.Email.EsEmailValido(), sc.Email, ""))
                        cmd.Parameters.AddWithValue("@socios", soc)

                        cmd.Parameters.AddWithValue("@N_Inscripcion", sc.NumeroRegistro)
                        cmd.Parameters.AddWithValue("@Fecha", fa)
                        cmd.Parameters.AddWithValue("@colegio", "41")
                        cmd.Parameters.AddWithValue("@descolegio", "SEVILLA")
                        cmd.ExecuteNonQuery()
                    End Using
                Next


                con.Close()
                DevExpress.Xpf.Core.DXSplashScreen.Close()
                DevExpress.Xpf.Core.DXMessageBox.Show("Creación del fichero " & d.FileName & " completada.", "Atención")
            Catch ex As Exception
                If (DevExpress.Xpf.Core.DXSplashScreen.IsActive) Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                ErrorNoControlado("GeneraMDBCSCAE", ex, Nothing)
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error en GeneraMDBCSCAE")
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Records a pending GCDEC action for the chosen date range. This method only writes the
    ''' acciones row; it produces no letters itself.
    ''' </summary>
    Public Shared Sub GeneraReclamacionesDocumentosEnCaja()
        ' The dialog opens with a default range from four years ago to one year ago, both counted
        ' from today.
        Dim de As Date = Today.AddYears(-4)
        Dim hasta As Date = Today.AddYears(-1)
        Dim di As New tsWPF.dxwIntervaloFechas(de, hasta, "Introduzca intervalo de fechas en las que el documento pasó a caja", True, True)
        If di.ShowDialog() Then
            Dim c As COASVDEntities = NuevoContextoCOASVD(False, Nothing, Nothing)
            Dim ac As New acciones
            c.acciones.AddObject(ac)
            With ac
                .Accion = "GCDEC"
                ' Parametros stores the two dates as "yyyy-MM-dd|yyyy-MM-dd", start first.
                ' Whatever reads this action has to split it on "|".
                .Parametros = di.FechaInicial.Value.ToString("yyyy-MM-dd") & "|" & di.FechaFinal.Value.ToString("yyyy-MM-dd")
                .idUsuario = Utilidades.UserActual.idUsuario
            End With
            ' SaveChanges inserts the action with the current user's id. Nothing is stored if the
            ' user cancels the interval dialog.
            c.SaveChanges()
            DevExpress.Xpf.Core.DXMessageBox.Show("Petición de envío de cartas de reclamación de documentos en caja generada correctamente", "Información")
        End If
    End Sub

End Class
