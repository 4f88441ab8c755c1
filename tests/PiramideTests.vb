''' <summary>
''' Tests drive Form1 through reflection, reading, setting or invoking its private members by name
''' and feeding keys through the protected OnKeyDown as if they were pressed. Each test opens a
''' shown form with Abre, so the pyramid has already been filled. Tablero then clears the Piram
''' array and places the cursor, so a test can lay its own tiles. Cursor reads X and Y back to check
''' where a move left it.
''' </summary>
Public Class PiramideTests
    ''' <summary>
    ''' Only non-shared, non-public members match. If a name matches none, GetField or GetMethod
    ''' returns Nothing and the call on it throws.
    ''' </summary>
    Private Const Privado As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A shown Form1, as the program starts it: Load has filled the pyramid.
    ''' </summary>
    Private Shared Function Abre() As Form1
        Dim Forma As New Form1
        ' Show raises Load before it returns, so every test starts from the filled pyramid.
        Forma.Show()
        Return Forma
    End Function

    Private Shared Function Campo(ByVal Forma As Form1, ByVal Nombre As String) As Object
        ' The result is an Object. Callers assign it straight to typed variables, which relies on
        ' late conversion being allowed.
        Return GetType(Form1).GetField(Nombre, Privado).GetValue(Forma)
    End Function

    Private Shared Function Llama(ByVal Forma As Form1, ByVal Metodo As String, ByVal ParamArray Args() As Object) As Object
        Return GetType(Form1).GetMethod(Metodo, Privado).Invoke(Forma, Args)
    End Function

    Private Shared Sub Pulsa(ByVal Forma As Form1, ByVal Tecla As Keys)
        ' OnKeyDown is protected, so the base lookup finds it, and Invoke still dispatches to any
        ' override in Form1. Modifiers arrive ORed into Tecla, as in Keys.Right Or Keys.Shift.
        GetType(Form).GetMethod("OnKeyDown", Privado).Invoke(Forma, New Object() {New KeyEventArgs(Tecla)})
    End Sub

    ''' <summary>
    ''' Empties the pyramid and puts the cursor on (PX, PY); the caller lays the tiles.
    ''' </summary>
    Private Shared Function Tablero(ByVal Forma As Form1, ByVal PX As Integer, ByVal PY As Integer) As Integer(,,)
        Dim Piram As Integer(,,) = Campo(Forma, "Piram")
        ' Piram is the form's own array, not a copy, so clearing it here and writing to it in the
        ' tests changes what the form sees.
        Array.Clear(Piram, 0, Piram.Length)
        GetType(Form1).GetField("X", Privado).SetValue(Forma, PX)
        GetType(Form1).GetField("Y", Privado).SetValue(Forma, PY)
        Return Piram
    End Function

    Private Shared Function Cursor(ByVal Forma As Form1) As Point
        Return New Point(Campo(Forma, "X"), Campo(Forma, "Y"))
    End Function

    <Fact>
    Public Sub StartFillsThePyramid()
        Using Forma As Form1 = Abre()
            Dim Piram As Integer(,,) = Campo(Forma, "Piram")
            ' Slot 0 counts the empty cells, and slots 1 to 27 count each tile value.
            Dim Veces(27) As Integer
            For Each Ficha As Integer In Piram
                Veces(Ficha) += 1
            Next
            For Valor As Integer = 1 To 27
                Assert.Equal(2, Veces(Valor))
            Next
            ' The cell at (4, 4) is expected to have nothing at level 0.
            Assert.Equal(0, Piram(4, 4, 0))
            For PX As Integer = 0 To 3
                For PY As Integer = 0 To 3
                    ' On each cell of the 4 by 4 block, the tile at level 0 must differ from the
                    ' one above it.
                    Assert.NotEqual(Piram(PX, PY, 0), Piram(PX, PY, 1))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OscureceAveragesWithOpaqueBlack()
        Using Forma As Form1 = Abre()
            Dim Oscuro As Color = Llama(Forma, "Oscurece", Color.LightGreen)
            ' LightGreen is 144, 238, 144. Halving each channel gives 72, 119, 72 at alpha 255.
            Assert.Equal(Color.FromArgb(255, 72, 119, 72), Oscuro)
        End Using
    End Sub

    <Fact>
    Public Sub ArrowsWalkOneCellAndStopAtTheEdges()
        Using Forma As Form1 = Abre()
            Pulsa(Forma, Keys.Left)
            Pulsa(Forma, Keys.Up)
            Assert.Equal(New Point(0, 0), Cursor(Forma))
            Pulsa(Forma, Keys.Right)
            Assert.Equal(New Point(1, 0), Cursor(Forma))
            Pulsa(Forma, Keys.Down)
            Assert.Equal(New Point(1, 1), Cursor(Forma))
            Pulsa(Forma, Keys.Left)
            Assert.Equal(New Point(0, 1), Cursor(Forma))
            Pulsa(Forma, Keys.Up)
            Assert.Equal(New Point(0, 0), Cursor(Forma))
            ' Once the cursor is set to (4, 4), Right and Down must leave it there, which shows 4
            ' is the last index.
            Tablero(Forma, 4, 4)(0, 0, 0) = 1
            Pulsa(Forma, Keys.Right)
            Pulsa(Forma, Keys.Down)
            Assert.Equal(New Point(4, 4), Cursor(Forma))
        End Using
    End Sub

    <Fact>
    Public Sub SlidingDropsBreaksOrIsBlocked()
        Using Forma As Form1 = Abre()
            ' Onto a lower stack: the tile falls to the floor and the cursor follows it.
            Dim Piram As Integer(,,) = Tablero(Forma, 0, 0)
            Piram(0, 0, 0) = 1 : Piram(0, 0, 1) = 2 : Piram(0, 0, 2) = 3
            ' The top tile 3 at (0, 0, 2) is expected to land on the empty floor of (1, 0).
            Pulsa(Forma, Keys.Right Or Keys.Shift)
            Assert.Equal(New Point(1, 0), Cursor(Forma))
            Assert.Equal({3, 0}, {Piram(1, 0, 0), Piram(0, 0, 2)})

            ' Onto its twin: both go.
            Piram = Tablero(Forma, 0, 0)
            Piram(0, 0, 0) = 1 : Piram(0, 0, 1) = 2 : Piram(1, 0, 0) = 2
            Pulsa(Forma, Keys.Right Or Keys.Control)
            Assert.Equal({1, 0, 0, 0}, {Piram(0, 0, 0), Piram(0, 0, 1), Piram(1, 0, 0), Piram(1, 0, 1)})

            ' Twins at one level break together, and what stood on the other one falls.
            Piram = Tablero(Forma, 0, 1)
            Piram(0, 1, 0) = 5 : Piram(0, 0, 0) = 5 : Piram(0, 0, 1) = 7
            ' Two 5s sit at level 0 of (0, 1) and (0, 0). Both go, and the 7 above drops to level
            ' 0.
            Pulsa(Forma, Keys.Up Or Keys.Alt)
            Assert.Equal(New Point(0, 0), Cursor(Forma))
            Assert.Equal({0, 7, 0}, {Piram(0, 1, 0), Piram(0, 0, 0), Piram(0, 0, 1)})

            ' Against a taller stack with another tile at its level: nothing moves.
            Piram = Tablero(Forma, 0, 0)
            Piram(0, 0, 0) = 5 : Piram(0, 1, 0) = 6 : Piram(0, 1, 1) = 7
            ' The 5 in (0, 0) faces a 6 at the same level of (0, 1), with a 7 above it.
            Pulsa(Forma, Keys.Down Or Keys.Shift)
            Assert.Equal(New Point(0, 0), Cursor(Forma))
            Assert.Equal({5, 6, 7}, {Piram(0, 0, 0), Piram(0, 1, 0), Piram(0, 1, 1)})

            ' From an empty cell: nothing moves.
            Piram = Tablero(Forma, 4, 4)
            Piram(3, 4, 0) = 5
            Pulsa(Forma, Keys.Left Or Keys.Shift)
            Assert.Equal(New Point(4, 4), Cursor(Forma))
            Assert.Equal(5, Piram(3, 4, 0))
        End Using
    End Sub

    <Fact>
    Public Sub RevisaCompletoOnlyOnAnEmptyPyramid()
        Using Forma As Form1 = Abre()
            Dim Piram As Integer(,,) = Tablero(Forma, 0, 0)
            ' With every cell cleared the result is True, and a single tile at (4, 0, 0) makes it
            ' False.
            Assert.True(Llama(Forma, "RevisaCompleto"))
            Piram(4, 0, 0) = 9
            Assert.False(Llama(Forma, "RevisaCompleto"))
        End Using
    End Sub
End Class
