' Working replacement of PKICOAS's UtilsBArray (byte arrays to files), written from its callers in VelreRex.
Namespace PKICOAS
    Public NotInheritable Class UtilsBArray
        ''' <summary>
        ''' Writes Datos to Fichero, creating its folder. Without Sobreescribir an existing file is an error
        ''' (callers delete it first). Descripcion names the operation in the error message.
        ''' </summary>
        Public Shared Sub Array2Fichero(Datos As Byte(), Descripcion As String, Fichero As String, Sobreescribir As Boolean)
            If Datos Is Nothing Then Throw New ArgumentNullException(NameOf(Datos))
            If IO.File.Exists(Fichero) AndAlso Not Sobreescribir Then
                Throw New TSException(If(String.IsNullOrEmpty(Descripcion), "", Descripcion & " ") & "El fichero " & Fichero & " ya existe", "PKI.FICHERO_EXISTENTE")
            End If
            Dim carpeta = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Fichero))
            If Not IO.Directory.Exists(carpeta) Then IO.Directory.CreateDirectory(carpeta)
            IO.File.WriteAllBytes(Fichero, Datos)
        End Sub
    End Class
End Namespace
