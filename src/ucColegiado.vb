Imports tsl5
Imports tsl5.serv_u
Imports tsl5.crypt
Imports tsl5.criptoServidorPrivada
Imports System.Data.Objects
Imports System.Linq.Dynamic
Imports tsWPF
Imports bdCOASVD
Imports System.Net.Mail
Imports ComunSolderel
Imports ComunSolderel.ProcesoFases
Imports tsPDFUtilsCore
Imports DevExpress.Xpf.Grid
Imports PKICOAS
Imports tsFluentFTP
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression
Imports Microsoft.Win32
Imports BouncyCastle.Crypto
Imports DevExpress.XtraScheduler

Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Entity context that every lookup, insert and delete in the save handler goes through, so the
    ''' changes it stages are saved with the same context.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Holds the photo, signature and full-signature image bytes from the form; a Nothing entry
    ''' means that image should be removed from the record.
    ''' </summary>
    Dim FicherosImagenes As _FicherosImagenes
    ''' <summary>
    ''' Colegiado record being edited, which the save handler validates and fills in before the save
    ''' proceeds.
    ''' </summary>
    Dim ra As Colegiados

    ''' <summary>
    ''' Runs before the save: setting Cancelar to True with MensajesError filled stops the save, and
    ''' only once validation passes are files, subscriptions and FTP fields changed.
    ''' </summary>
    Private Sub ucColegiado_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        Dim ht As New Hashtable

        Dim Campos = cbCamposPublicos.EditValue
        ' The list is rebuilt on every save, so if the combo has no selection it ends up empty
        ' rather than keeping old values.
        ra.CamposPublicosTMP = New List(Of Integer)
        ra.Alias = ra.NumeroColegiado

        If Campos IsNot Nothing Then
            For Each r In Campos
                ra.CamposPublicosTMP.Add(r)

            Next
        End If
        ra.EstableceCamposPublicos()

        Dim ValidarNif = ValidarDocumentoIdentidad.CompruebaNif(ra.NIF)
        ' A passport-type document counts like an invalid DNI/NIE here: Spanish nationals get an
        ' error, and other nationals need a passport number instead.
        If Not ValidarNif.EsCorrecto OrElse ValidarNif.TipoDocumento = ValidarDocumentoIdentidad.TiposDocumentosEnum.Pasaporte Then
            If ra.idNacionalidadActual = bd.Enumeraciones.First(Function(x) x.Codigo = "PAIS.ES").idEnumeracion Then
                ' Each error key is added only once per run, so Hashtable.Add does not throw on a
                ' duplicate key.
                ht.Add("ALMACENAR-NIF", "El DNI/NIE no es correcto")
            Else
                If ra.Pasaporte Is Nothing OrElse ra.Pasaporte.Trim = "" Then
                    ht.Add("ALMACENAR-PASAPORTE", "Para colegiados extranjeros ha de indicar el nº del pasaporte")
                End If

            End If

        End If

        ' First throws if the type or residence college id has no matching enumeration, so both
        ' ids must be set before saving.
        Dim Mo = bd.Enumeraciones.First(Function(X) X.idEnumeracion = ra.idTipoColegiado)
        Dim Col = bd.Enumeraciones.First(Function(X) X.idEnumeracion = ra.idColegioResidencia)

        ' Residents must belong to the Sevilla college and non-residents must not; both branches
        ' use the same key because only one can apply.
        If Mo.Codigo = "TIPCOL.RE" Then
            If Col.Codigo <> "COR.SE" Then
                ht.Add("ALMACENAR-COLEGIORESIDENCIA", "El Colegio no puede ser otro que SEVILLA si es un colegiado Residente")
            End If
        Else
            If Col.Codigo = "COR.SE" Then
                ht.Add("ALMACENAR-COLEGIORESIDENCIA", "El Colegio no puede ser SEVILLA si es no es un colegiado Residente")
            End If
        End If

        ' The province is looked up by name first, then by its stored code, and both residence
        ' fields are then overwritten from the matching row so they agree.
        Dim prov = bd.Provincias.FirstOrDefault(Function(x) x.Nombre = ra.Provincia)
        If prov Is Nothing Then
            prov = bd.Provincias.FirstOrDefault(Function(x) x.CodigoProvincia = ra.CodigoProvinciaResidencia)
        End If
        If prov IsNot Nothing Then
            ra.CodigoProvinciaResidencia = prov.CodigoProvincia

            ra.ProvinciaResidencia = prov.Nombre
        Else
            ht.Add("ALMACENAR-PROVINCIA", "La Provincia de residencia es incorrecta")
        End If

        ' Validation errors return here, before any file, subscription or FTP change is made.
        If ht.Count > 0 Then
            MensajesError = ht
            Cancelar = True

            Exit Sub
        End If
        ' With no photo in memory, any existing file row is deleted and the link cleared;
        ' otherwise a new Ficheros is created only when there is no id yet, and the bytes are
        ' written to the linked entity.
        If FicherosImagenes.FicheroFoto Is Nothing Then
            If ra.idFicheroFoto IsNot Nothing Then
                bd.Ficheros.DeleteObject(bd.Ficheros.First(Function(x) x.idFichero = ra.idFicheroFoto))
                ra.idFicheroFoto = Nothing
            End If
        Else
            If ra.idFicheroFoto Is Nothing Then
                ra.FicheroFoto = New Ficheros
                With ra.FicheroFoto
                    .idTipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.FOTO").idEnumeracion
                    .Descripcion = "Foto Colegiado " & ra.NIF
                    .NombreFichero = ra.NIF & ".jpg"
                    .FechaCreacion = Now
                End With
            End If
            ra.FicheroFoto.Fichero = FicherosImagenes.FicheroFoto
        End If
        ' The signature follows the same pattern as the photo, with the signature file type.
        If FicherosImagenes.FicheroFirma Is Nothing Then
            If ra.idFicheroFirma IsNot Nothing Then
                bd.Ficheros.DeleteObject(bd.Ficheros.First(Function(x) x.idFichero = ra.idFicheroFirma))
                ra.idFicheroFirma = Nothing
            End If
        Else
            If ra.idFicheroFirma Is Nothing Then
                ra.FicheroFirmaA = New Ficheros
                With ra.FicheroFirmaA
                    .idTipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.FIRMA").idEnumeracion
                    .Descripcion = "Firma Colegiado " & ra.NIF
                    .NombreFichero = ra.NIF & ".jpg"
                    .FechaCreacion = Now
                End With
            End If
            ra.FicheroFirmaA.Fichero = FicherosImagenes.FicheroFirma
        End If
        ' The full signature uses the same file type and file name as the signature; only the
        ' description differs.
        If FicherosImagenes.FicheroFirmaCompleta Is Nothing Then
            If ra.idFicheroFirmaC IsNot Nothing Then
                bd.Ficheros.DeleteObject(bd.Ficheros.First(Function(x) x.idFichero = ra.idFicheroFirmaC))
                ra.idFicheroFirmaC = Nothing
            End If
        Else
            If ra.idFicheroFirmaC Is Nothing Then
                ra.FicheroFirmaC = New Ficheros
                With ra.FicheroFirmaC
                    .idTipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.FIRMA").idEnumeracion
                    .Descripcion = "Firma Completa Colegiado " & ra.NIF
                    .NombreFichero = ra.NIF & ".jpg"
                    .FechaCreacion = Now
                End With
            End If
            ra.FicheroFirmaC.Fichero = FicherosImagenes.FicheroFirmaCompleta
        End If


        Dim SuscripcionesSeleccionadas As List(Of Suscripcion)
        SuscripcionesSeleccionadas = Me.gcSuscripciones.ElementosSeleccionados.Cast(Of Suscripcion).ToList

        Dim NumSuscripciones As Integer = ra.suscripciones.Count
        ' The loop runs backwards so that deleting an item does not shift the indexes still to be
        ' visited; it removes subscriptions whose category is no longer selected.
        For i = NumSuscripciones - 1 To 0 Step -1
            If Not SuscripcionesSeleccionadas.Any(Function(x) x.idTipoCategoria = ra.suscripciones.ElementAtOrDefault(i).idTipoCategoria) And Not SuscripcionesSeleccionadas.Any(Function(x) x.idTipoCategoria = ra.suscripciones.ElementAtOrDefault(i).idTipoCategoria) Then
                bd.suscripciones.DeleteObject(ra.suscripciones.ElementAtOrDefault(i))
            End If
        Next
        ' Only categories that do not have a subscription yet are added, so saving again does not
        ' create duplicates.
        For Each r In SuscripcionesSeleccionadas
            If Not ra.suscripciones.Any(Function(x) x.idTipoCategoria = r.idTipoCategoria) Then
                Dim s As New suscripciones
                s.idTipoCategoria = r.idTipoCategoria
                ra.suscripciones.Add(s)
            End If
        Next

        ' The FTP password is a SHA1 of a fixed prefix plus the NIF, then an MD5 of that. The same
        ' NIF always gives the same value, so it is recomputed on every save.
        Dim pass = tsl5.crypt.SHA1("GarsaNor." & ra.NIF)
        Dim PassMD5 = tsl5.serv_u.GeneraMD5(pass)

        ra.ClaveServidorFTP = PassMD5
        ' Each colegiado gets a directory named by NIF, and the permission string is that
        ' directory with a fixed flag suffix.
        Dim Directorio = "C:\JALBEREN\COLEGIADOS\" & ra.NIF
        ra.DirectorioFTP = Directorio
        ra.SKEY = ""
        ra.TipoPassword = 0
        ra.PermisosFTP = Directorio & "|RWAMLP"

    End Sub
End Class
