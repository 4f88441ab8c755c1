' Stand-in for irrKlang's .NET engine, a Windows-only library that no registry here serves, with
' only what Form1 calls. There is no sound device, so nothing is heard: Play2D reads the length
' of the WAV file from its header and prints the file it plays, and IsCurrentlyPlaying is True
' until that length has passed.
Namespace IrrKlang
    Public Class ISoundEngine
        Private ReadOnly Fin As New Dictionary(Of String, DateTime)

        ''' <summary>
        ''' Gives Nothing, as the engine does, when the file can't be opened as a WAV file.
        ''' </summary>
        Public Function Play2D(ByVal Archivo As String) As ISound
            Dim Segundos As Double
            Try
                Segundos = Duracion(Archivo)
            Catch errArchivo As Exception
                Console.WriteLine("irrKlang: could not open " & Archivo)
                Return Nothing
            End Try
            Fin(Archivo) = DateTime.Now.AddSeconds(Segundos)
            Console.WriteLine("irrKlang: playing " & Archivo)
            Return New ISound
        End Function

        Public Function IsCurrentlyPlaying(ByVal Archivo As String) As Boolean
            Return Fin.ContainsKey(Archivo) AndAlso DateTime.Now < Fin(Archivo)
        End Function

        ''' <summary>
        ''' The size of the data chunk over the bytes per second that the fmt chunk gives.
        ''' </summary>
        Private Shared Function Duracion(ByVal Archivo As String) As Double
            Using Lector As New BinaryReader(File.OpenRead(Archivo))
                If Not Text.Encoding.ASCII.GetString(Lector.ReadBytes(12)) Like "RIFF????WAVE" Then
                    Throw New InvalidDataException(Archivo)
                End If
                Dim BytesPorSegundo As Integer
                Do
                    Dim Id As String = Text.Encoding.ASCII.GetString(Lector.ReadBytes(4))
                    Dim Tamaño As Integer = Lector.ReadInt32()
                    If Id = "data" Then Return Tamaño / BytesPorSegundo
                    Dim Trozo As Byte() = Lector.ReadBytes(Tamaño + (Tamaño And 1))
                    If Id = "fmt " Then BytesPorSegundo = BitConverter.ToInt32(Trozo, 8)
                Loop
            End Using
        End Function
    End Class

    Public Class ISound
    End Class
End Namespace
