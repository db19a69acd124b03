' Working replacement of the maker's tsZIP (extracting one entry of a zip archive), written from its
' callers in VelreRex over System.IO.Compression.
Imports System.IO
Imports System.IO.Compression
Imports ComponentAce.Compression.Archiver

Namespace tsZIP

    Public NotInheritable Class zip
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes the entry Entrada of the zip FicheroZip (matched by path or by file name, ignoring
        ''' case) to FicheroDestino, reporting the percent done to Progreso after each block. When
        ''' Progreso sets cancel, the partial file is deleted and OperationCanceledException thrown.
        ''' </summary>
        Public Shared Sub ExtraeDeZip(FicheroZip As String, Entrada As String, FicheroDestino As String, Progreso As BaseArchiver.OnOverallProgressDelegate)
            Dim reloj = Diagnostics.Stopwatch.StartNew
            Dim cancelado As Boolean = False
            Using archivo = New ZipArchive(File.OpenRead(FicheroZip), ZipArchiveMode.Read)
                Dim e = archivo.Entries.FirstOrDefault(Function(x) String.Equals(x.FullName, Entrada, StringComparison.OrdinalIgnoreCase) OrElse
                                                                   String.Equals(x.Name, Entrada, StringComparison.OrdinalIgnoreCase))
                If e Is Nothing Then Throw New FileNotFoundException("El fichero zip no contiene " & Entrada, Entrada)
                Using origen = e.Open, destino = File.Create(FicheroDestino)
                    Dim bloque(81919) As Byte
                    Dim hecho As Long = 0
                    Do
                        Dim n = origen.Read(bloque, 0, bloque.Length)
                        If n = 0 Then Exit Do
                        destino.Write(bloque, 0, n)
                        hecho += n
                        Dim pc As Double = hecho * 100.0 / Math.Max(e.Length, hecho)
                        Dim resta = TimeSpan.FromTicks(CLng(reloj.Elapsed.Ticks * (100 - pc) / pc))
                        If Progreso IsNot Nothing Then Progreso(archivo, pc, reloj.Elapsed, resta, ProcessOperation.Extract, ProgressPhase.Process, cancelado)
                        If cancelado Then Exit Do
                    Loop
                End Using
            End Using
            If cancelado Then
                File.Delete(FicheroDestino)
                Throw New OperationCanceledException("Extracción cancelada")
            End If
        End Sub
    End Class

End Namespace
