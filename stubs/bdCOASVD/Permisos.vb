' Working replacement of bdCOASVD's permisos rules, written from their callers in VelreRex: the rights
' (tsWPF.Permisos) of a user on a permission code, from the user's own authorisation, else from the
' authorisations of the user's group.
Namespace bdCOASVD
    Partial Public Class permisos

        ' Rights of idUsuario on CodigoPermiso (the caller's source file, Fichero, is not needed to work
        ' them out). An unknown code or user gives no rights.
        Public Shared Function ObtienePermisos(bd As COASVDEntities, CodigoPermiso As String, idUsuario As Integer, Optional Fichero As String = Nothing) As tsWPF.Permisos
            Dim p = bd.permisos.FirstOrDefault(Function(x) x.CodigoPermiso = CodigoPermiso)
            If p Is Nothing Then Return New tsWPF.Permisos
            Return ObtienePermisos(bd, CType(p.idPermiso, Integer?), idUsuario)
        End Function

        ' Rights of idUsuario on the permission idPermiso (no permission: no rights).
        Public Shared Function ObtienePermisos(bd As COASVDEntities, idPermiso As Integer?, idUsuario As Integer) As tsWPF.Permisos
            If Not idPermiso.HasValue Then Return New tsWPF.Permisos
            Dim u = bd.usuarios.FirstOrDefault(Function(x) x.idUsuario = idUsuario)
            If u Is Nothing Then Return New tsWPF.Permisos
            Dim id = idPermiso.Value
            Dim aus = bd.autorizacionesusuarios.Where(Function(x) x.idPermiso = id AndAlso x.idUsuario = idUsuario).ToList()
            Dim aug = bd.autorizacionesgrupos.Where(Function(x) x.idPermiso = id AndAlso x.idGrupo = u.idGrupo).ToList()
            Return Combina(aus, aug)
        End Function

        ' The same rule over lists already read (all the authorisations of every permission): the
        ' authorisations of CodigoPermiso for the user, or for the user's group.
        Public Shared Function ObtienePermisos(Usuario As usuarios, Aus As IEnumerable(Of autorizacionesusuarios), Aug As IEnumerable(Of autorizacionesgrupos), CodigoPermiso As String, idUsuario As Integer) As tsWPF.Permisos
            If Usuario Is Nothing Then Return New tsWPF.Permisos
            Dim propias = Aus.Where(Function(x) x.idUsuario = idUsuario AndAlso x.permisos IsNot Nothing AndAlso x.permisos.CodigoPermiso = CodigoPermiso).ToList()
            Dim grupo = Aug.Where(Function(x) x.idGrupo.Equals(Usuario.idGrupo) AndAlso x.permisos IsNot Nothing AndAlso x.permisos.CodigoPermiso = CodigoPermiso).ToList()
            Return Combina(propias, grupo)
        End Function

        ' A user's own authorisation, when there is one, decides; otherwise any authorisation of the
        ' group grants a right. Exporting goes with printing.
        Public Shared Function Combina(DelUsuario As IList(Of autorizacionesusuarios), DelGrupo As IList(Of autorizacionesgrupos)) As tsWPF.Permisos
            Dim r As New tsWPF.Permisos
            If DelUsuario.Count > 0 Then
                r.Consultar = DelUsuario.Any(Function(x) x.PermitirConsultas)
                r.Nuevos = DelUsuario.Any(Function(x) x.PermitirNuevos)
                r.Modificar = DelUsuario.Any(Function(x) x.PermitirModificaciones)
                r.Eliminar = DelUsuario.Any(Function(x) x.PermitirEliminaciones)
                r.Impresion = DelUsuario.Any(Function(x) x.PermitirImpresiones)
                r.Otros = DelUsuario.Any(Function(x) x.OtrosPermisos)
            Else
                r.Consultar = DelGrupo.Any(Function(x) x.PermitirConsultas)
                r.Nuevos = DelGrupo.Any(Function(x) x.PermitirNuevos)
                r.Modificar = DelGrupo.Any(Function(x) x.PermitirModificaciones)
                r.Eliminar = DelGrupo.Any(Function(x) x.PermitirEliminaciones)
                r.Impresion = DelGrupo.Any(Function(x) x.PermitirImpresiones)
                r.Otros = DelGrupo.Any(Function(x) x.OtrosPermisos)
            End If
            r.Exportar = r.Impresion
            Return r
        End Function
    End Class
End Namespace
