Imports System.IO
Imports NUnit.Framework
Imports NormeBex.FemUtl

' J8, J9 and J10: building, solving and reporting a 2D frame (cm, daN).
<TestFixture>
Public Class FemTests
    ''' <summary>
    ''' J and A are those of a 30x50 rectangle, 30*50^3/12 = 312500 and 30*50 = 1500, so EJ is
    ''' 9.375e10 in every closed-form value below.
    ''' </summary>
    Const E As Double = 300000, J As Double = 312500, A As Double = 1500
    Const EJ As Double = E * J

    ' A member from (0,0) to (L,0) with the given unknowns on its six components.
    Private Shared Function Asta(ByVal L As Double, ParamArray minc() As Integer) As fem2d
        ' minc holds six numbers, one per member component: in these tests 1 and 4 are the end
        ' rotations, 3 and 6 the horizontal displacements of the two ends, and 5 the vertical
        ' displacement of the second end.
        Dim f As New fem2d()
        Dim r As Integer
        Utili.AggiungiNodo_(f, 0, 0)
        Utili.AggiungiNodo_(f, L, 0)
        Utili.AggiungiAsta(f, 1, 2, J, A, E, r)
        For i As Integer = 1 To 6
            f.fem_minc(1, i) = minc(i - 1)
            ' An unknown is added only when a number exceeds the current count, so each call adds
            ' at most one: 1, 0, 0, 3, 0, 5 gives a count of 3, not 5, and the caller adds the
            ' rest.
            If minc(i - 1) > f.fem_ninc Then Utili.AggiungiIncognita(f, r)
        Next
        Return f
    End Function

    Private Shared Sub Risolvi(ByVal f As fem2d)
        Dim r As Integer
        ' The stiffness solve must succeed before the load solve, the order the example also uses;
        ' a singular system stops at the first assertion.
        f.fem_risolvo_sistema_str(r)
        Assert.AreEqual(1, r)
        f.fem_risolvo_sistema_car(r)
        Assert.AreEqual(1, r)
    End Sub

    ' Two spans of 500 made by splitting one member of 1000 at a new node 3; rotations 1, 2, 3 at
    ' nodes 1, 3, 2 and horizontal displacements 4, 5 at nodes 3 and 2.
    Private Shared Function TraveContinua() As fem2d
        Dim f As fem2d = Asta(1000, 1, 0, 0, 3, 0, 5)
        Dim r As Integer
        ' These bring the count to 5, the highest number passed to Asta, which added only three.
        Utili.AggiungiIncognita(f, r)
        Utili.AggiungiIncognita(f, r)
        Assert.AreEqual(3, Utili.AggiungiNodo_(f, 500, 0))
        ' After the split, member 1 runs from the new node 3 to node 2 and keeps unknowns 3 and 5,
        ' while member 2 runs from node 1 to node 3 with A, J and E copied.
        Utili.spezza_asta(f, 3)
        Assert.AreEqual(2, f.fem_nast)
        Assert.AreEqual({3, 2, 1, 3}, {f.fem_ast(1, 0), f.fem_ast(1, 1), f.fem_ast(2, 0), f.fem_ast(2, 1)})
        Assert.AreEqual({A, J, E}, {f.fem_A(2), f.fem_J(2), f.fem_E(2)})
        ' Both pieces then share rotation 2 and horizontal displacement 4 at node 3, and rotation
        ' 1 moves to member 2's start at node 1.
        f.fem_minc(1, 1) = 2 : f.fem_minc(1, 3) = 4
        f.fem_minc(2, 1) = 1 : f.fem_minc(2, 4) = 2 : f.fem_minc(2, 6) = 4
        Return f
    End Function

    '---------------------------------------------------------------- J8

    <Test>
    Public Sub NodiEntroLaTolleranzaEPosizioneFissa()
        Dim f As New fem2d()
        Assert.AreEqual(1, Utili.AggiungiNodo_(f, 0, 0, "A"))
        Assert.AreEqual(2, Utili.AggiungiNodo_(f, 500, 0))
        ' A point 0.0005 away in each coordinate is taken as node 1: no node is added and its text
        ' joins node 1's.
        Assert.AreEqual(1, Utili.AggiungiNodo_(f, 0.0005, -0.0005, "B"))
        Assert.AreEqual("|A|B|", f.fem_InfoNod(1))
        Assert.AreEqual(2, f.fem_nnod)
        ' With the trailing 1 and 2 the new node takes number 2 and the former node 2 becomes 3.
        Assert.AreEqual(2, Utili.AggiungiNodo_(f, 250, 0, "M", 1, 2))
        Assert.AreEqual({0.0, 250.0, 500.0}, {f.fem_nod(1, 0), f.fem_nod(2, 0), f.fem_nod(3, 0)})
        Assert.AreEqual("|M|", f.fem_InfoNod(2))
        Assert.AreEqual(2, Utili.Puntanodo_(f, 250, 0))
        ' A point 10 away from every node gives 0.
        Assert.AreEqual(0, Utili.Puntanodo_(f, 260, 0))
    End Sub

    <Test>
    Public Sub CapacitaDiNodiAsteEIncognite()
        Dim f As New fem2d(MaxNodi:=2, MaxAste:=1, MaxIncognite:=1)
        Dim r As Integer
        Utili.AggiungiNodo_(f, 0, 0)
        Utili.AggiungiNodo_(f, 500, 0)
        Utili.AggiungiAsta(f, 1, 2, J, A, E, r)
        Utili.AggiungiIncognita(f, r, "rot")
        Assert.AreEqual(1, r)
        Assert.AreEqual("rot", f.fem_InfoInc(1))
        ' Cleared so only the dialogs of the refused additions below are recorded; they share one
        ' title.
        Dialoghi.Azzera()
        Assert.AreEqual(0, Utili.AggiungiNodo_(f, 100, 0, "", 1, 1))
        Assert.AreEqual(0, Utili.AggiungiNodo_(f, 100, 0, "", 1, 5))
        Utili.AggiungiAsta(f, 2, 1, J, A, E, r)
        Assert.AreEqual(0, r)
        Utili.AggiungiIncognita(f, r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({2, 1, 1}, {f.fem_nnod, f.fem_nast, f.fem_ninc})
        Assert.AreEqual({"FEM 2D - UTILITA'"}, Dialoghi.Visti())
    End Sub

    <Test>
    Public Sub AstaMemorizzataDallEstremoConXMinore()
        Dim f As New fem2d()
        Dim r As Integer
        ' Node 1 is at x = 500 and node 2 at x = 0, so the member given as 1 to 2 is expected
        ' stored as 2 to 1; the vertical member, equal in x, is expected with its lower node 3
        ' first.
        Utili.AggiungiNodo_(f, 500, 0)
        Utili.AggiungiNodo_(f, 0, 0)
        Utili.AggiungiNodo_(f, 0, -300)
        Utili.AggiungiAsta(f, 1, 2, J, A, E, r, "trave", 0.001, 0.002)
        Utili.AggiungiAsta(f, 2, 3, J, A, E, r)
        Assert.AreEqual({2, 1, 3, 2}, {f.fem_ast(1, 0), f.fem_ast(1, 1), f.fem_ast(2, 0), f.fem_ast(2, 1)})
        Assert.AreEqual("trave", f.fem_InfoAst(1))
        Assert.AreEqual({0.001, 0.002}, {f.fem_lamimp(1), f.fem_muimp(1)})
        ' CercaAsta_ finds a member only with its ends in the stored order, else 0.
        Assert.AreEqual(1, Utili.CercaAsta_(f, 2, 1))
        Assert.AreEqual(0, Utili.CercaAsta_(f, 1, 2))
    End Sub

    <Test>
    Public Sub MolleECedimenti()
        Dim f As New fem2d(MaxMolle:=2, MaxCedimenti:=1)
        Dim r As Integer
        Assert.AreEqual(1, Utili.aggiungi_molla_(f, 3, 500, 0.1))
        Assert.AreEqual({3.0, 500.0, 0.1}, {f.fem_mol_inc(1), f.fem_mol_val(1), f.fem_mol_imp(1)})
        ' A settlement adds a spring of stiffness 1e8 on the unknown and records the settlement
        ' with that spring's index, here 2.
        Utili.aggiungi_cedimp_(f, 2, 1.5, r)
        Assert.AreEqual(1, r)
        Assert.AreEqual({2.0, 100000000.0, 0.0}, {f.fem_mol_inc(2), f.fem_mol_val(2), f.fem_mol_imp(2)})
        Assert.AreEqual({1.5, 2.0}, {f.fem_cvi_val(1), f.fem_cvi_mol(1)})
        ' A third spring exceeds MaxMolle and gives 0.
        Assert.AreEqual(0, Utili.aggiungi_molla_(f, 1, 1, 0))
        Dialoghi.Azzera()
        ' A second settlement exceeds MaxCedimenti: ritorno 0 and neither count grows.
        Utili.aggiungi_cedimp_(f, 1, 1, r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({2, 1}, {f.fem_mol_nro, f.fem_cvi_nro})
        Assert.AreEqual({"FEM 2D - UTILITA'"}, Dialoghi.Visti())
    End Sub

    <Test>
    Public Sub CarichiSuUnaAstaA60Gradi()
        Dim f As New fem2d()
        Dim r As Integer
        Utili.AggiungiNodo_(f, 0, 0)
        ' The member rises at 60 degrees with length 200, so cos = 0.5 and sin = 0.866 relate its
        ' axes to the global ones.
        Utili.AggiungiNodo_(f, 100, 100 * Math.Sqrt(3))
        Utili.AggiungiAsta(f, 1, 2, J, A, E, r)
        Dim q = Function() New Double() {f.fem_qort1(1), f.fem_qort2(1), f.fem_qpar1(1), f.fem_qpar2(1)}.Select(Function(v) Math.Round(v, 3)).ToArray()
        ' Worked: 10 per unit of horizontal projection is 10*0.5 = 5 per unit length, split into
        ' 5*0.5 = 2.5 across and -5*0.866 = -4.33 along; the far end gives twice these.
        Utili.AggiungiCaricoAstaVerticaleProiettato(f, 1, 10, 20)
        Assert.AreEqual({2.5, 5.0, -4.33, -8.66}, q())
        Utili.ResettaCarichiAgenti(f)
        ' Worked: 10 per unit of vertical projection is 10*0.866 = 8.66 per unit length, split
        ' into 8.66*0.866 = 7.5 across and 8.66*0.5 = 4.33 along.
        Utili.AggiungiCaricoAstaOrizzontaleProiettato(f, 1, 10, 0)
        Assert.AreEqual({7.5, 0, 4.33, 0}, q())
        Utili.ResettaCarichiAgenti(f)
        Utili.AggiungiCaricoAstaVerticaleGlobale(f, 1, 10, 0)
        Assert.AreEqual({5.0, 0, -8.66, 0}, q())
        Utili.ResettaCarichiAgenti(f)
        Utili.AggiungiCaricoAstaOrizzontaleGlobale(f, 1, 10, 0)
        Assert.AreEqual({8.66, 0, 5.0, 0}, q())
        ' Local loads add to what is stored: 8.66 + 1, 0 + 2, 5 + 3 and 0 + 4.
        Utili.AggiungiCaricoAstaOrtogonaleLocale(f, 1, 1, 2)
        Utili.AggiungiCaricoAstaParalleloLocale(f, 1, 3, 4)
        Assert.AreEqual({9.66, 2, 8.0, 4}, q())
        Utili.AggiungiCaricoConcentratoSuIncognita(f, 2, 7)
        ' Concentrated loads on one unknown add up, 7 + 1 = 8, until ResettaCarichiAgenti clears
        ' them with the member loads.
        Utili.AggiungiCaricoConcentratoSuIncognita(f, 2, 1)
        Assert.AreEqual(8.0, f.fem_ft(2))
        Utili.ResettaCarichiAgenti(f)
        Assert.AreEqual({0, 0, 0, 0}, q())
        Assert.AreEqual(0.0, f.fem_ft(2))
    End Sub

    <Test>
    Public Sub ScambiaNodo()
        Dim f As New fem2d()
        Dim r As Integer
        Utili.AggiungiNodo_(f, 0, 0, "A")
        Utili.AggiungiNodo_(f, 500, 0, "B")
        Utili.AggiungiNodo_(f, 500, 300)
        Utili.AggiungiAsta(f, 1, 2, J, A, E, r)
        Utili.AggiungiAsta(f, 2, 3, J, A, E, r)
        ' Coordinates and texts move and member ends are renumbered, so member 1 is again stored
        ' from its end with smaller x.
        Utili.ScambiaNodo(f, 1, 2)
        Assert.AreEqual({500.0, 0.0}, {f.fem_nod(1, 0), f.fem_nod(2, 0)})
        Assert.AreEqual({"|B|", "|A|"}, {f.fem_InfoNod(1), f.fem_InfoNod(2)})
        Assert.AreEqual({2, 1, 1, 3}, {f.fem_ast(1, 0), f.fem_ast(1, 1), f.fem_ast(2, 0), f.fem_ast(2, 1)})
    End Sub

    <Test>
    Public Sub SpezzaAstaSoloSuUnPuntoInterno()
        Dim f As fem2d = Asta(1000, 1, 0, 0, 2, 0, 3)
        ' Node 3 is 10 off the axis and the point at (1000, 0) is the member's end, so neither
        ' split changes the member count.
        Utili.AggiungiNodo_(f, 500, 10)
        Utili.AggiungiNodo_(f, 1000, 0, "", 0)
        Utili.spezza_asta(f, 3)
        Utili.spezza_asta(f, 4)
        Assert.AreEqual(1, f.fem_nast)
        TraveContinua()
    End Sub

    <Test>
    Public Sub Azzeramenti()
        Dim f As fem2d = Asta(500, 1, 0, 0, 2, 0, 3)
        Dim r As Integer
        Utili.aggiungi_cedimp_(f, 3, 1, r)
        Utili.AggiungiCaricoConcentratoSuIncognita(f, 3, 5)
        ' ResettaContatori zeroes only the counts, leaving coordinates and loads in the tables;
        ' ResettaTutto clears those too.
        Utili.ResettaContatori(f)
        Assert.AreEqual({0, 0, 0, 0, 0}, {f.fem_nnod, f.fem_nast, f.fem_ninc, f.fem_mol_nro, f.fem_cvi_nro})
        Assert.AreEqual(500.0, f.fem_nod(2, 0))
        Assert.AreEqual(5.0, f.fem_ft(3))
        Utili.ResettaTutto(f)
        Assert.AreEqual({0.0, 0.0, 0.0, 0.0}, {f.fem_nod(2, 0), f.fem_ft(3), f.fem_E(1), f.fem_mol_val(1)})
        Assert.AreEqual({0, 0}, {f.fem_ast(1, 1), f.fem_minc(1, 4)})
    End Sub

    <Test>
    Public Sub AggiungiInfo()
        ' The text is trimmed, wrapped in bars and appended, and left out when empty or already
        ' present.
        Assert.AreEqual("|A|", Utili.AggiungiInfo_(" A "))
        Assert.AreEqual("|A|B|", Utili.AggiungiInfo_("B", "|A|"))
        Assert.AreEqual("|A|B|", Utili.AggiungiInfo_("|B|", "|A|B|"))
        Assert.AreEqual("|A|", Utili.AggiungiInfo_("", "|A|"))
    End Sub

    '---------------------------------------------------------------- J9

    <Test>
    Public Sub TraveAppoggiataConCaricoUniforme()
        Dim f As fem2d = Asta(500, 1, 0, 0, 2, 0, 3)
        ' q = 10 over L = 500 gives qL^2/8 = 312500 at midspan, end shears of qL/2 = 2500 and a
        ' deflection 5qL^4/384EJ of about 0.0868.
        Utili.AggiungiCaricoAstaVerticaleGlobale(f, 1, 10, 10)
        Risolvi(f)
        Assert.AreEqual(10 * 500 ^ 2 / 8, f.fem_mom_(1, 250), 0.01)
        Assert.AreEqual(0, f.fem_mom_(1, 0), 0.01)
        Assert.AreEqual({2500.0, -2500.0}, {Math.Round(f.fem_tag_(1, 0), 6), Math.Round(f.fem_tag_(1, 500), 6)})
        Assert.AreEqual(5 * 10 * 500 ^ 4 / 384 / EJ, f.fem_deform_(1, 250), 0.000001)
        Dim rv(3) As Double
        ' rv is read from index 1: the expected values put the moment at 1, the vertical force at
        ' 2 and the horizontal one at 3.
        f.fem_reazioni(rv, 1)
        Assert.AreEqual({0.0, 2500.0, 0.0}, rv.Skip(1).Select(Function(v) Math.Round(v, 6) + 0.0).ToArray())
        f.fem_reazioni(rv, 2)
        Assert.AreEqual(2500.0, rv(2), 0.000001)
    End Sub

    <Test>
    Public Sub TraveContinuaSuTreAppoggi()
        Dim f As fem2d = TraveContinua()
        Utili.AggiungiCaricoAstaVerticaleGlobale(f, 1, 10, 10)
        Utili.AggiungiCaricoAstaVerticaleGlobale(f, 2, 10, 10)
        Risolvi(f)
        ' Member 2 ends and member 1 starts at the middle support, where both spans give -qL^2/8 =
        ' -312500 and the reaction is 1.25qL = 6250.
        Assert.AreEqual(-10 * 500 ^ 2 / 8, f.fem_mom_(2, 500), 0.01)
        Assert.AreEqual(-10 * 500 ^ 2 / 8, f.fem_mom_(1, 0), 0.01)
        Dim rv(3) As Double
        f.fem_reazioni(rv, 3)
        Assert.AreEqual(1.25 * 10 * 500, rv(2), 0.000001)
    End Sub

    <Test>
    Public Sub CaricoAssialeLineareECurvaturaImposta()
        ' Axial load from 0 to 10 with both ends held: qL/6 at the first end, qL/3 at the second.
        Dim f As fem2d = Asta(500, 1, 0, 0, 2, 0, 0)
        ' Components 3 and 6 have no unknown, so both ends are held along the axis.
        Utili.AggiungiCaricoAstaParalleloLocale(f, 1, 0, 10)
        Risolvi(f)
        Assert.AreEqual(10 * 500 / 6.0, f.fem_nor_(1, 0), 0.000001)
        Assert.AreEqual(-10 * 500 / 3.0, f.fem_nor_(1, 500), 0.000001)
        ' A free curvature on a simply supported member bends it into a parabola that stays on
        ' both supports.
        f = Asta(500, 1, 0, 0, 2, 0, 3)
        ' Worked: a curvature of 1e-5 over 500 gives 1e-5*500^2/8 = 0.3125 at midspan; only its
        ' size is checked.
        f.fem_muimp(1) = 0.00001
        Risolvi(f)
        Assert.AreEqual(0, f.fem_deform_(1, 500), 0.000000001)
        Assert.AreEqual(0.00001 * 500 ^ 2 / 8, Math.Abs(f.fem_deform_(1, 250)), 0.000000001)
    End Sub

    <Test>
    Public Sub MensolaConForzaInPunta()
        Dim f As fem2d = Asta(500, 0, 0, 0, 1, 2, 3)
        ' Unknowns 2 and 3 are the free end's vertical and horizontal displacements, so 1000 acts
        ' across the member and 5000 along it.
        Utili.AggiungiCaricoConcentratoSuIncognita(f, 2, 1000)
        Utili.AggiungiCaricoConcentratoSuIncognita(f, 3, 5000)
        Risolvi(f)
        ' Worked: 1000*500^3/(3*9.375e10) is about 0.444, and the axial lengthening
        ' 5000*500/(300000*1500) about 0.00556.
        Dim punta As Double = 1000 * 500 ^ 3 / 3 / EJ
        Assert.AreEqual(punta, f.fem_X(2), 0.0000001)
        Assert.AreEqual(1000 * 500, f.fem_mom_(1, 0), 0.001)
        Assert.AreEqual(5000 * 500 / E / A, f.fem_X(3), 0.0000001)
        Assert.AreEqual({5000.0, 5000.0}, {f.fem_nor_(1, 0), f.fem_nor_(1, 500)})
        Dim x, y As Double
        ' At a = 250 a tip load gives Pa^2(3L-a)/6EJ, 5/16 of the tip value; fem_deftot adds the
        ' point's own position, fem_spostam gives the displacement alone, fem_progre the
        ' undeformed point.
        f.fem_deftot(1, 250, 1, x, y)
        Assert.AreEqual(5 / 16 * punta, y, 0.000001)
        Assert.AreEqual(250 + f.fem_X(3) / 2, x, 0.001)
        f.fem_spostam(1, 250, 1, x, y)
        Assert.AreEqual(5 / 16 * punta, y, 0.000001)
        Assert.AreEqual(f.fem_X(3) / 2, x, 0.001)
        f.fem_progre(1, 250, x, y)
        Assert.AreEqual({250.0, 0.0}, {x, y})
        Assert.AreEqual(Math.Sqrt(punta ^ 2 + f.fem_X(3) ^ 2), Utili.MassimoSpostamentoNodale_(f), 0.0000001)
        ' The fixed end reacts against the loads; at the loaded free end the nodal loads cancel.
        Dim rv(3) As Double
        f.fem_reazioni(rv, 1)
        Assert.AreEqual({1000 * 500.0, -1000.0, -5000.0}, rv.Skip(1).Select(Function(v) Math.Round(v, 6)).ToArray())
        f.fem_reazioni(rv, 2, 1)
        Assert.AreEqual({0.0, 0.0, 0.0}, rv.Skip(1).Select(Function(v) Math.Round(v, 6) + 0.0).ToArray())
    End Sub

    <Test>
    Public Sub CedimentoDiUnIncastro()
        Dim f As fem2d = Asta(500, 0, 0, 0, 0, 1, 0)
        Dim r As Integer
        ' The settlement acts through the stiff spring, so the end moves close to 1 but not
        ' exactly, hence the 0.001 tolerance.
        Utili.aggiungi_cedimp_(f, 1, 1, r)
        Risolvi(f)
        Assert.AreEqual(1, f.fem_X(1), 0.001)
        ' Worked: a unit settlement of a member fixed at both ends gives end moments of 6EJ/L^2 =
        ' 2250000, opposite at the two ends; 0.1% of it is allowed.
        Assert.AreEqual(6 * EJ / 500 ^ 2, Math.Abs(f.fem_mom_(1, 0)), 6 * EJ / 500 ^ 2 * 0.001)
        Assert.AreEqual(-f.fem_mom_(1, 0), f.fem_mom_(1, 500), 1)
    End Sub

    <Test>
    Public Sub SistemaSingolare()
        ' All six components are free, so nothing holds the member and the stiffness solve must
        ' fail with its error dialog.
        Dim f As fem2d = Asta(500, 1, 2, 3, 4, 5, 6)
        Dim r As Integer
        Dialoghi.Azzera()
        f.fem_risolvo_sistema_str(r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({"ERRORE !"}, Dialoghi.Visti())
    End Sub

    '---------------------------------------------------------------- J10

    <Test>
    Public Sub StampaDataBase()
        Dim f As fem2d = Asta(500, 1, 0, 0, 2, 0, 3)
        Dim r As Integer
        Utili.AggiungiCaricoAstaVerticaleGlobale(f, 1, 10, 10)
        Utili.aggiungi_cedimp_(f, 3, 0.5, r)
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "db.txt")
        ' Rows are found by their header lines and split on "|"; each row ends with "|", hence the
        ' empty last field.
        Utili.StampaDataBase(f, nome)
        Dim righe As String() = File.ReadAllLines(nome)
        Dim campi = Function(riga As String) riga.Split("|"c).Select(Function(c) c.Trim()).ToArray()
        Dim i As Integer = Array.IndexOf(righe, "Numero nodi=2")
        Assert.AreEqual({"2", "500", "0", ""}, campi(righe(i + 3)))
        i = Array.IndexOf(righe, "Numero aste=1")
        Assert.AreEqual({"1", "1", "2", "1", "0", "0", "2", "0", "3", ""}, campi(righe(i + 2)))
        Assert.AreEqual({"1", "10", "10", "0", "0", "1500", "312500", "300000", ""}, campi(righe(i + 5)))
        i = Array.IndexOf(righe, "Numero incognite=3")
        Assert.AreEqual({"3", "0", "0", ""}, campi(righe(i + 4)))
        i = Array.IndexOf(righe, "Numero cedimenti vincolari imposti=1")
        Assert.AreEqual({"1", "0.5", "1", ""}, campi(righe(i + 2)))
        i = Array.IndexOf(righe, "Numero molle=1")
        ' The settlement's spring is listed with the others, stiffness 1e8 on unknown 3.
        Assert.AreEqual({"1", "100000000", "3", "0", ""}, campi(righe(i + 2)))
    End Sub

    <Test>
    Public Sub InfoSuAsteENodi()
        Dim f As fem2d = TraveContinua()
        Assert.That(Utili.InfoAsta_(f, 1), Does.StartWith("|PunAst=1|n1=3|n2=2|i1=2|i2=0|i3=4|i4=3|i5=0|i6=5|"))
        Assert.That(Utili.InfoAsta_(f, 2), Does.StartWith("|PunAst=2|n1=1|n2=3|"))
        ' Numbers outside 1 to fem_nast give an empty text.
        Assert.AreEqual({"", ""}, {Utili.InfoAsta_(f, 0), Utili.InfoAsta_(f, 3)})
        Utili.AggiungiCaricoConcentratoSuIncognita(f, 4, 7)
        ' The node's unknowns are listed with their concentrated loads, zero ones included, R for
        ' the rotation and X for the horizontal displacement.
        Assert.AreEqual("|PunNod=3|X=500|Y=0|ft(2).R=0|ft(4).X=7|", Utili.InfoNodo_(f, 3))
        Assert.AreEqual("", Utili.InfoNodo_(f, -1))
    End Sub

    <Test>
    Public Sub IncogniteSuUnNodoElencateUnaVolta()
        Dim f As fem2d = TraveContinua()
        Dim n As Integer
        Dim p(5), t(5) As Integer
        ' Unknowns 2 and 4 sit at node 3 on both members yet are listed once; the expected types
        ' are 0 for the rotation and 2 for the horizontal displacement.
        Utili.CercaIncogniteSuNodo(f, 3, n, p, t)
        Assert.AreEqual(2, n)
        Assert.AreEqual({2, 4, 0, 2}, {p(0), p(1), t(0), t(1)})
        Utili.CercaIncogniteSuNodo(f, 9, n, p, t)
        Assert.AreEqual(0, n)
    End Sub
End Class
