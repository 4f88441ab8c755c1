' Runs a spoken pyramid matching puzzle. Load deals 27 pairs of numbered tiles into a five-layer
' grid, draws it and announces the cursor cell through Leer. Arrow keys call Mover, which either
' moves the cursor or, with Shift, Ctrl or Alt held, pushes the top tile into the neighbouring
' column. Baja then lets tiles fall and removes equal pairs that touch, IrrKlang plays the
' matching sound and LeeZ speaks the new top tile. Piram, X and Y are the state that every drawing
' and speaking method reads. When RevisaCompleto finds the grid empty, the player can refill the
' grid or close the form.
Imports System.Runtime.InteropServices
Public Class Form1
    Dim Engine As New IrrKlang.ISoundEngine
    Dim Soni As IrrKlang.ISound
    ''' <summary>
    ''' Indexed (x, y, z) with z the layer, and layer z uses x and y from 0 to 4 - z. A value of 0
    ''' means empty, and any other value is a tile number that indexes nombres. The bound of 5
    ''' allows indices 0 to 5, but only 0 to 4 are used.
    ''' </summary>
    Dim Piram(5, 5, 5) As Integer
    ''' <summary>
    ''' Spoken name and image file name for each tile number from 1 to 27; entry 0 lines up with the
    ''' empty value.
    ''' </summary>
    Dim nombres() As String = {"Bomba", "Alfa", "Beta", "Gamma", _
                               "Delta", "Omega", "Círculo", _
                               "Triángulo", "Cuadrado", "Pentágono", _
                               "Hexágono", "Bolígrafo", "Lápiz", "Pegamento", _
                               "Sacapuntas", "Tijeras", "Cubo", "Cilindro", _
                               "Prisma", "Cono", "Pirámide", "elefante", _
                               "Jirafa", "León", "Tigre", "Tortuga", _
                               "Águila", "Pelícano"}
    ''' <summary>
    ''' X and Y are the cursor column on the base grid, kept within 0 to 4 by Mover.
    ''' </summary>
    Dim X As Integer = 0
    Dim Y As Integer = 0
    Dim z As Integer = 0
    ''' <summary>
    ''' Depth offset of each layer as a fraction of the cell width and height; CalculaMedidas turns
    ''' these into XGrosor and YGrosor.
    ''' </summary>
    Dim XPendiente As Single = 0.5
    Dim YPendiente As Single = 0.5
    Dim Ancho As Single
    Dim alto As Single
    Dim XGrosor, YGrosor As Single
    Dim AnchuraTotal As Single
    Dim AlturaTotal As Single
    Dim XIni As Single
    Dim YIni As Single
    ''' <summary>
    ''' Counts the images drawn during the current PintaTodo pass.
    ''' </summary>
    Dim Cuenta As Integer = 0
    Private Sub Form1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
  
            ' Builds a bit mask from the modifiers (Shift 1, Ctrl 2, Alt 4), so any one of them
            ' makes Mover push a tile. Arrows map to direction 0 left, 1 down, 2 right and 3 up.
            Dim Shift As Integer = 0
            If e.Shift Then Shift += 1
            If e.Control Then Shift += 2
            If e.Alt Then Shift += 4
            If e.KeyCode = Keys.Left Then
                Mover(0, Shift)
            End If
            If e.KeyCode = Keys.Up Then
                Mover(3, Shift)
            End If
            If e.KeyCode = Keys.Right Then
                Mover(2, Shift)
            End If
            If e.KeyCode = Keys.Down Then
                Mover(1, Shift)
            End If

    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Leer("Bienvenido a la pirámide fatal")
        Engine.Play2D(Application.StartupPath & "\Intro.wav")
        ' Seeds Rnd so each game gets a different deal.
        Randomize()
        X = 0 : Y = 0 : z = 0
        ' CalculaMedidas must run before LlenaPiram, because its final PintaTodo uses the layout
        ' fields.
        CalculaMedidas()

        LlenaPiram()
    End Sub
    Private Sub Form1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        PintaTodo()
    End Sub
    ''' <summary>
    ''' Deals each tile number 1 to 27 exactly twice across 54 cells. The base takes 24 of the first
    ''' 27, and the 3 left over plus a fresh 1 to 27 make 30. Those 30 fill layers 1 to 4 (16 + 9 +
    ''' 4 + 1) and empty the list.
    ''' </summary>
    Private Sub LlenaPiram()
        Dim Indice As Integer = 0
        Dim Bomba As New List(Of Integer)
        For I As Integer = 1 To 27
            Bomba.Add(I)
        Next

        For x As Integer = 0 To 4
            For y As Integer = 0 To 4
                ' Cell (4, 4) of the base stays empty, which leaves one open column at the start.
                If Bomba.Count > 0 And Not (x = 4 And y = 4) Then
                    Indice = Int(Rnd() * Bomba.Count)
                    Piram(x, y, 0) = Bomba.Item(Indice)
                    Bomba.RemoveAt(Indice)
                Else
                    Piram(x, y, 0) = 0
                End If

            Next
        Next
        For I As Integer = 1 To 27
            Bomba.Add(I)
        Next
        For x As Integer = 0 To 3
            For y As Integer = 0 To 3
                If Bomba.Count > 0 Then
                    ' Redraws until the tile differs from the one directly beneath it, so layer 1
                    ' never starts with an equal pair stacked on the base.
                    Do
                        Indice = Int(Rnd() * Bomba.Count)
                    Loop While Piram(x, y, 0) = Bomba.Item(Indice)
                    Piram(x, y, 1) = Bomba.Item(Indice)
                    Bomba.RemoveAt(Indice)
                End If

            Next
        Next
        For x As Integer = 0 To 2
            For y As Integer = 0 To 2
                If Bomba.Count > 0 Then
                    Indice = Int(Rnd() * Bomba.Count)
                    Piram(x, y, 2) = Bomba.Item(Indice)
                    Bomba.RemoveAt(Indice)
                End If

            Next
        Next
        For x As Integer = 0 To 1
            For y As Integer = 0 To 1
                If Bomba.Count > 0 Then
                    Indice = Int(Rnd() * Bomba.Count)
                    Piram(x, y, 3) = Bomba.Item(Indice)
                    Bomba.RemoveAt(Indice)
                End If

            Next
        Next
        For x As Integer = 0 To 0
            For y As Integer = 0 To 0
                If Bomba.Count > 0 Then
                    Indice = Int(Rnd() * Bomba.Count)
                    Piram(x, y, 4) = Bomba.Item(Indice)
                    Bomba.RemoveAt(Indice)
                End If

            Next
        Next

        PintaTodo()
    End Sub

    ''' <summary>
    ''' Shift defaults to -2, so a call without it only moves the cursor.
    ''' </summary>
    Private Sub Mover(ByVal Direc As Integer, Optional ByVal Shift As Integer = -2)
        Dim Sonido As Integer = 0
        Dim P2 As Integer = X
        Dim Q2 As Integer = Y
        ' Each direction beeps and stops at the grid edge; otherwise P2, Q2 becomes the
        ' neighbouring column.
        Select Case Direc
            Case 0
                If X <= 0 Then Beep() : Exit Sub
                P2 = X - 1
            Case 1
                If Y >= 4 Then Beep() : Exit Sub
                Q2 = Y + 1
            Case 2
                If X >= 4 Then Beep() : Exit Sub
                P2 = X + 1
            Case 3
                If Y <= 0 Then Beep() : Exit Sub
                Q2 = Y - 1

        End Select
        ' A direction outside 0 to 3 leaves the target on the cursor, so the cell is only
        ' announced.
        If P2 = X And Q2 = Y Then LeeZ() : Exit Sub

        If Shift > 0 Then 'si pulsa shift 
            ' Drawing erases nothing, so Invalidate queues a Paint that clears the form before the
            ' tiles are drawn again.
            Me.Invalidate()
            If altura(X, Y) < 0 Then 'Si está vacío
                Soni = Engine.Play2D(Application.StartupPath & "\EspacioVacío.wav")
                Exit Sub
            End If
            ' Example: a top tile at z = 2 over a neighbour topped at z = 1 differs by 1, which is
            ' a slide. An empty neighbour has height -1, so a tile at z = 0 slides but one at z =
            ' 2 (difference 3) hits.
            If altura(P2, Q2) < altura(X, Y) Then 'hay algo donde voy, pero es más bajo
                If (altura(X, Y) - altura(P2, Q2)) = 1 Then
                    Sonido = 1 'sonido deslizar
                Else
                    Sonido = 2 'golpeó
                End If
                ' The tile keeps its layer index in the new column. Baja drops it, and if it lands
                ' on its twin it removes both and sets Sonido to -1, so no slide sound follows.
                Piram(P2, Q2, altura(X, Y)) = Piram(X, Y, altura(X, Y))
                Piram(X, Y, altura(X, Y)) = 0
                Baja(P2, Q2, Sonido)

                X = P2 : Y = Q2
            ElseIf Piram(P2, Q2, altura(X, Y)) = Piram(X, Y, altura(X, Y)) Then 'Puede casarse
                Sonido = 3 'Sonidi de soltar
                Piram(P2, Q2, altura(X, Y)) = 0
                Piram(X, Y, altura(X, Y)) = 0
                Baja(P2, Q2)

                X = P2 : Y = Q2
            Else
                ' Blocked, so the cursor stays where it is.
                Sonido = 4 'Golpe o crash
            End If
        Else
            X = P2 : Y = Q2
        End If

        ' After a match, the announcement waits until the break sound ends in the case 3 branch
        ' below.
        If Sonido <> 3 Then
            LeeZ()
        End If

        PintaTodo()
        ' The win check runs before the sound, so a refill exits without playing it.
        If RevisaCompleto() Then
            If MsgBox("Felicidades!, ha conseguido resolver el puzzle." & vbNewLine & _
                  "¿desea empezar de nuevo?", vbQuestion + vbYesNo, "Puzzle completado") = vbYes Then
                LlenaPiram()
                Exit Sub
            Else
                MsgBox("Hasta la vista")
                Me.Close()
            End If
        End If


        Select Case Sonido
            Case 1
                Soni = Engine.Play2D(Application.StartupPath & "\Desliza.wav")
            Case 2
                Soni = Engine.Play2D(Application.StartupPath & "\Desliza-golpe.wav")
            Case 3

                Soni = Engine.Play2D(Application.StartupPath & "\Desliza-Rompe.wav")
                ' Spins until IrrKlang no longer reports the file as playing. Key input is blocked
                ' meanwhile, and LeeZ speaks only after the sound.
                Do
                Loop While Engine.IsCurrentlyPlaying(Application.StartupPath & "\Desliza-Rompe.wav")

                LeeZ()
            Case 4
                Soni = Engine.Play2D(Application.StartupPath & "\Golpe.wav")
        End Select
    End Sub

    ''' <summary>
    ''' Speaks the name and layer of the highest tile in the cursor column; for example, tile 2 at
    ''' layer 1 gives "Beta 1".
    ''' </summary>
    Private Sub LeeZ()
        For I As Integer = 4 To 0 Step -1
            If Piram(X, Y, I) > 0 Then
                Leer(nombres(Piram(X, Y, I)) & " " & I)
                Exit Sub
            End If

        Next
        Leer("Vacío")


    End Sub

    ''' <summary>
    ''' Returns the highest layer holding a tile at (Px, PY), or -1 for an empty column; Mover
    ''' compares these heights to choose slide, hit or match.
    ''' </summary>
    Private Function altura(ByVal Px As Integer, ByVal PY As Integer) As Integer
        Dim alt As Integer = -1

        For II As Integer = 4 To 0 Step -1
            If Piram(Px, PY, II) > 0 Then
                alt = II
                Exit For
            End If

        Next
        Return alt
    End Function
    ''' <summary>
    ''' Scans from layer 4 down. A tile over an empty cell moves down one and is checked again on
    ''' the next pass, so it falls until it rests. A tile resting on its twin removes both, plays
    ''' the break sound to its end and sets NumSonido to -1. Called without the argument, that write
    ''' does not reach the caller.
    ''' </summary>
    Private Sub Baja(ByVal Px As Integer, ByVal PY As Integer, Optional ByRef NumSonido As Integer = -2)
        For II As Integer = 4 To 1 Step -1
            If Piram(Px, PY, II) > 0 Then
                If Piram(Px, PY, II - 1) = 0 Then
                    Piram(Px, PY, II - 1) = Piram(Px, PY, II)
                    Piram(Px, PY, II) = 0
                End If
                If Piram(Px, PY, II - 1) = Piram(Px, PY, II) Then
                    Piram(Px, PY, II) = 0
                    Piram(Px, PY, II - 1) = 0

                    Soni = Engine.Play2D(Application.StartupPath & "\Desliza-Rompe.wav")
                    Do
                    Loop While Engine.IsCurrentlyPlaying(Application.StartupPath & "\Desliza-Rompe.wav")

                    NumSonido = -1

                End If
            End If
        Next
    End Sub
    Private Sub CalculaMedidas()


        ' Fits five cells plus their depth offsets into 95% of the smaller window side. Example:
        ' 600 x 400 gives alto = 380 / 7.5 ≈ 50.67, XGrosor ≈ 25.33, AnchuraTotal = 380, XIni =
        ' 110 and YIni = 10.
        Dim AltoVent As Integer = Me.Height
        Dim AncVent As Integer = Me.Width
        If AltoVent < AncVent Then
            alto = (AltoVent * 0.95) / (5 * (YPendiente + 1))
            Ancho = alto
        Else
            Ancho = (AncVent * 0.95) / (5 * (XPendiente + 1))
            alto = Ancho
        End If
        XGrosor = Ancho * XPendiente
        YGrosor = alto * YPendiente
        AnchuraTotal = 5 * (Ancho + XGrosor)
        AlturaTotal = 5 * (alto + YGrosor)
        XIni = (AncVent - AnchuraTotal) / 2
        YIni = (AltoVent - AlturaTotal) / 2
    End Sub

    ''' <summary>
    ''' Draws one tile as a box with front face PointArr, lower face Parr2 and right face Parr3; the
    ''' last two are darkened by Oscurece.
    ''' </summary>
    Private Sub PintaFicha(ByVal PX As Integer, ByVal PY As Integer, ByVal PZ As Integer)
        Dim PuntoInicial, PuntoFinal, P3, P4 As PointF
        Dim PuntoFinal2, P32, P42 As PointF
        Dim PointArr, Parr2, Parr3 As PointF()
        Dim Colorita() As Color
        Dim Xnueva, YNueva As Single
        Dim Graf As Graphics
        Dim Brush As SolidBrush
        Dim tmpimg As Image
        Dim ImgSource As String
        Dim PimgArr As PointF()
        Xnueva = XIni
        YNueva = YIni
        Dim errImg As Exception
        Dim lapiz As Pen
        ReDim Colorita(4)
        Colorita(0) = Color.Aquamarine
        Colorita(1) = Color.LightGreen
        Colorita(2) = Color.Brown
        Colorita(3) = Color.Yellow
        Colorita(4) = Color.White
        lapiz = New Pen(Color.Red)
        ' Each layer below 4 shifts by one XGrosor and YGrosor, so layer 0 sits four offsets
        ' down-right of the top layer.
        Xnueva += PX * Ancho + XGrosor * (4 - PZ)
        YNueva += PY * alto + YGrosor * (4 - PZ)
        PuntoInicial.X = Xnueva : PuntoInicial.Y = YNueva
        PuntoFinal.X = Xnueva + Ancho : PuntoFinal.Y = YNueva
        P3.X = Xnueva : P3.Y = YNueva + alto
        P32.X = Xnueva + Ancho : P32.Y = YNueva + alto

        P4.X = PuntoFinal.X + XGrosor : P4.Y = PuntoFinal.Y + YGrosor
        P42.X = P3.X + XGrosor : P42.Y = P3.Y + YGrosor
        PuntoFinal2.X = P32.X + XGrosor : PuntoFinal2.Y = P32.Y + YGrosor
        ReDim PointArr(3)
        PointArr(0) = PuntoInicial : PointArr(1) = PuntoFinal : PointArr(2) = P32 : PointArr(3) = P3
        ReDim Parr2(3)
        Parr2(0) = P3 : Parr2(1) = P32 : Parr2(2) = PuntoFinal2 : Parr2(3) = P42
        ReDim Parr3(3)
        Parr3(0) = PuntoFinal : Parr3(1) = P4 : Parr3(2) = PuntoFinal2 : Parr3(3) = P32

        ' The fill colour comes from Colorita, which holds one colour per layer.
        Brush = New SolidBrush(Colorita(PZ))
        Graf = Me.CreateGraphics
        Graf.FillPolygon(Brush, PointArr)
        Brush.Color = Oscurece(Brush.Color)
        Graf.FillPolygon(Brush, Parr2)
        Graf.FillPolygon(Brush, Parr3)

        Brush.Dispose()
        Graf.Dispose()
        If PX = X And PY = Y Then

            ' The cursor outline is red or orange depending on the parity of the second at draw
            ' time.
            If Date.Now.TimeOfDay.Seconds Mod 2 = 0 Then
                lapiz.Color = Color.Red
            Else
                lapiz.Color = Color.Orange
            End If

        Else
            lapiz.Color = Color.Beige

        End If

        Graf = Me.CreateGraphics
        Graf.DrawPolygon(lapiz, PointArr)
        Graf.DrawPolygon(lapiz, Parr2)
        Graf.DrawPolygon(lapiz, Parr3)
        lapiz.Dispose()
        Graf.Dispose()

        ' The image path comes from the tile's name, and a file that fails to load leaves the tile
        ' without a picture.
        ImgSource = nombres(Piram(PX, PY, PZ)) & ".jpg"
        ImgSource = Application.StartupPath & "\Imágenes\" & ImgSource
        Try
            tmpimg = Image.FromFile(ImgSource)
        Catch errImg
            Graf.Dispose()
            Exit Sub
        End Try

        Cuenta += 1


        ReDim PimgArr(2)
        ' These three points map the image's upper-left, upper-right and lower-left corners onto
        ' the front face.
        PimgArr(0) = PuntoInicial : PimgArr(1) = PuntoFinal : PimgArr(2) = P3
        Graf = Me.CreateGraphics
        Graf.DrawImage(tmpimg, PimgArr)
        Graf.Dispose()
        tmpimg.Dispose()

    End Sub
    ''' <summary>
    ''' Draws layer 0 first so upper layers cover the ones below, and skips empty cells.
    ''' </summary>
    Private Sub PintaTodo()
        Cuenta = 0
        For z As Integer = 0 To 4
            For y As Integer = 0 To 4
                For x As Integer = 0 To 4
                    If Piram(x, y, z) > 0 Then
                        PintaFicha(x, y, z)

                    End If

                Next

            Next
        Next
    End Sub
    ''' <summary>
    ''' Averages each channel with opaque black; for example, LightGreen (255, 144, 238, 144)
    ''' becomes (255, 72, 119, 72).
    ''' </summary>
    Private Function Oscurece(ByVal Color1 As Color) As Color
        Dim A As Integer
        Dim R, G, B As Integer

        A = CInt(Color1.A) + Color.Black.A
        A = A \ 2
        R = Color1.R + Color.Black.R
        R = R \ 2
        G = Color1.G + Color.Black.G
        G = G \ 2
        B = Color1.B + Color.Black.B
        B = B \ 2
        Return Color.FromArgb(A, R, G, B)
    End Function
    ''' <summary>
    ''' True only when every cell of the five layers is 0, that is, once all pairs have been
    ''' removed.
    ''' </summary>
    Private Function RevisaCompleto() As Boolean

        For x As Integer = 0 To 4
            For y As Integer = 0 To 4
                For z As Integer = 0 To 4

                    If Piram(x, y, z) > 0 Then
                        Return False
                    End If

                Next

            Next
        Next

        Return True

    End Function
End Class
