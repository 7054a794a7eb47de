' Tests the PfdEc2 section solver and the CA helpers in cm and daN. Most tests build the same way:
' geometry with SezioneRettangolareInserisci, then bars, then materials, then loads and
' tolerances. After that they call Ec2_calcolodeformazioni for the equilibrium plane, or
' Ec2_calcoloreazioni for the forces of a given plane, and read strains, stresses and extreme
' coordinates back from the same object. Other tests write the materials and the database to text
' files, or check resisting moments, the failure mode, the decompression moment and
' AggiustaSezione. Dialoghi is reset before a test counts the messages it records, and it supplies
' the output folder.
Imports System.IO
Imports NUnit.Framework
Imports NormeBex.PfdCA

' J11 to J14: section analysis (PfdEc2) and RC resisting moments (PfdCA.CA), in cm and daN.
<TestFixture>
Public Class SezioniTests
    ''' <summary>
    ''' Concrete and steel design strengths in daN/cm2; the printed diagrams show -141.67 at strain
    ''' -0.002 and a yield plateau at -3913.
    ''' </summary>
    Const FCD As Double = 141.67, FYD As Double = 3913

    ' A 30x50 section with 10 cm2 at y 4 and 5 cm2 at y 46, ultimate materials, Mz 1e6 and N -5e4.
    Private Shared Function Sezione() As PfdEc2
        ' Each call returns a fresh object, so no test sees another test's loads or plane.
        Dim p As New PfdEc2()
        Dim r As Integer
        CA.SezioneRettangolareInserisci(p, 30, 50, r)
        CA.InserisciDueFerriSecchi(p, 4, 10, 46, 5)
        CA.MomRot_datifissi_SLU(p, FCD, FYD, FYD)
        ' solage_ec2(1) holds the moment and (3) the axial force; (2) stays 0, as the database
        ' print shows.
        p.solage_ec2(1) = 1000000 : p.solage_ec2(3) = -50000
        ' The reaction asserts in the first test use these same tolerances: 10 on the moment and 1
        ' on N.
        p.tolsol_ec2(1) = 10 : p.tolsol_ec2(2) = 10 : p.tolsol_ec2(3) = 1
        Return p
    End Function

    '---------------------------------------------------------------- J11

    <TestCase(0)>
    <TestCase(1)>
    <TestCase(3)>
    Public Sub PianoDiEquilibrioPerOgniPuntoDiApplicazione(ByVal npnt As Integer)
        Dim p As PfdEc2 = Sezione()
        Dim r As Integer
        ' Whichever reference point npnt_ec2 selects, the solved plane must give back the applied
        ' Mz and N.
        p.npnt_ec2 = npnt : p.ysn_ec2 = 10
        p.Ec2_calcolodeformazioni()
        Assert.AreEqual(0, p.errore_ec2)
        p.Ec2_calcoloreazioni(r)
        Assert.AreEqual(1000000, p.solrea_ec2(1), 10)
        Assert.AreEqual(-50000, p.solrea_ec2(3), 1)
    End Sub

    <Test>
    Public Sub LettureDelPianoDiEquilibrio()
        Dim p As PfdEc2 = Sezione()
        p.Ec2_calcolodeformazioni()
        ' Ec2_equilibrio_(0, y) gives the plane's strain at height y; a positive Mz compresses the
        ' top edge (y 50) and stretches the bottom.
        Dim alto As Double = p.Ec2_equilibrio_(0, 50), basso As Double = p.Ec2_equilibrio_(0, 0)
        Assert.That(alto < 0 And basso > 0)
        Dim d(5) As Double
        ' Ec2_DeforMassime fills six outputs, in the order the next line asserts: top, bottom,
        ' top, then the bar strains 0, 1, 0.
        p.Ec2_DeforMassime(d(0), d(1), d(2), d(3), d(4), d(5), "")
        Assert.AreEqual({alto, basso, alto, p.Ec2_EpselaFerro_(0), p.Ec2_EpselaFerro_(1), p.Ec2_EpselaFerro_(0)}, d)
        Dim smin, smax As Double, vmin, vmax As Integer
        p.Utl_SigmaMinMaxContorno(0, smin, vmin, smax, vmax)
        ' The tensile strength of the concrete is nil, so the highest stress on the contour is 0;
        ' the lowest is the parabola stress at the top strain.
        Assert.AreEqual({p.Ec2_SigmaMateriale_(alto, 0), 0.0}, {smin, smax})
        Assert.AreEqual({0, 2}, {vmin, vmax})
        ' The tension bar is still elastic; the force is stress times area.
        Assert.AreEqual(2050000 * p.Ec2_EpselaFerro_(1), p.Ec2_SigmaFerro_(1), 0.000001)
        Assert.AreEqual(10 * p.Ec2_SigmaFerro_(1), p.Ec2_ForzaFerro_(1), 0.000001)
        Dim pc, pv As Integer
        Assert.AreEqual({46.0, 4.0}, {p.Utl_ymaxfer_(), p.Utl_yminfer_()})
        ' Vertex 2 of contour 0 is the lowest point (y 0); vertex 0 is at the top (y 50).
        Assert.AreEqual({50.0, 0.0, 15.0, -15.0}, {p.Utl_ymaxver_(), p.Utl_yminver_(0, pc, pv), p.Utl_zmaxver_(), p.Utl_zminver_()})
        Assert.AreEqual({0, 2}, {pc, pv})
        Dim r As Integer
        ' Inverting the parabola: sigma = -fcd/2 gives (1 - eps/0.002)^2 = 0.5, so eps = -0.002 (1
        ' - sqrt 0.5), about -0.000586.
        Assert.AreEqual(-0.002 * (1 - Math.Sqrt(0.5)), p.Utl_EpsilonDaSigma_(-FCD / 2, 0, r), 0.000000001)
        ' On the elastic branch of the steel, 1956.5 / 2050000 gives about 0.000954; r = 1 reports
        ' success.
        Assert.AreEqual(FYD / 2 / 2050000, p.Utl_EpsilonDaSigma_(FYD / 2, 1, r), 0.000000001)
        Assert.AreEqual(1, r)
    End Sub

    <Test>
    Public Sub MaterialiElasticiForoEFerroFuoriContorno()
        Dim p As New PfdEc2()
        Dim r As Integer
        CA.SezioneRettangolareInserisci(p, 30, 50, r)
        p.Utl_InserMaterElastCompress(-0.0035, 300000)
        ' The material list grows by one on each call, hence the count of 2.
        p.Utl_InserMaterElastico(-0.001, 0.001, 2050000, -1)
        Assert.AreEqual(2, p.nromat_ec2)
        ' The bar uses material 1, and puncof_ec2 = -1 places it outside any contour, so no
        ' concrete is subtracted for it.
        p.nrofer_ec2 = 1 : p.yfer_ec2(0) = 46 : p.afer_ec2(0) = 10 : p.punmaf_ec2(0) = 1 : p.puncof_ec2(0) = -1
        ' The hole tables have no capacity in the constructor: the caller sizes them.
        ReDim p.zfor_ec2(0), p.yfor_ec2(0), p.afor_ec2(0), p.puncfr_ec2(0)
        p.nrofor_ec2 = 1 : p.yfor_ec2(0) = 25 : p.afor_ec2(0) = 100 : p.puncfr_ec2(0) = 0
        ' Only the constant term is set, giving a uniform strain of -0.001.
        p.defoeq_ec2(3) = -0.001
        p.Ec2_calcoloreazioni(r)
        ' Worked: concrete 300000 x -0.001 x 1400 net cm2 = -420000, steel 2050000 x -0.001 x 10 =
        ' -20500, N = -440500.
        Assert.AreEqual(300000 * -0.001 * (1500 - 100) + 2050000 * -0.001 * 10, p.solrea_ec2(3), 0.001)
        ' eps = 0.0001 y - 0.003: -0.003 at the bottom edge, 0.002 at the top, 0.0016 at the bar.
        p.defoeq_ec2(1) = 0.0001 : p.defoeq_ec2(3) = -0.003
        p.Ec2_calcoloreazioni(r)
        ' With these arguments the ratio is the bottom edge strain over the compression limit:
        ' 0.003 / 0.0035, about 0.857.
        p.ec2_rapportiepsilon(0, -1, 1, 0)
        Assert.AreEqual(0.003 / 0.0035, p.rapeps_ec2, 0.000000001)
        ' Without arguments the bar counts: 0.0016 over its material limit of 0.001 gives 1.6.
        p.ec2_rapportiepsilon()
        Assert.AreEqual(1.6, p.rapeps_ec2, 0.000000001)
    End Sub

    <Test>
    Public Sub SottozonaConPiuPuntiCheVertici()
        ' A diagonal plane puts the square's other two corners inside the band from -0.01 to 0,
        ' which cuts all four edges: six points on a contour of four vertices.
        Dim p As New PfdEc2(MaxVertici:=4)
        Dim r As Integer
        CA.SezioneRettangolareInserisci(p, 30, 50, r)
        p.Utl_InserMaterElastico(-0.01, 0.01, 300000)
        ' Corners: -0.021 at (y 0, z -15), 0.011 at (50, 15), -0.005 at the other two; the strain
        ' at the centroid (25, 0) is 0.008 - 0.013 = -0.005.
        p.defoeq_ec2(1) = 0.008 / 25 : p.defoeq_ec2(2) = 0.008 / 15 : p.defoeq_ec2(3) = -0.013
        p.Ec2_calcoloreazioni(r)
        Assert.AreEqual(1, r)
        ' Elastic everywhere: N is E times the area times the strain at the centroid.
        Assert.AreEqual(300000 * 1500 * -0.005, p.solrea_ec2(3), 0.001)
    End Sub

    <Test>
    Public Sub MaterialeConTrattoDegenere()
        Dim p As New PfdEc2()
        Dim r As Integer
        ' The diagram repeats the strain -0.002, so its second segment has zero length in strain
        ' and jumps from -100 to -50.
        Dim x As Double() = {-0.0035, -0.002, -0.002, 0}, y As Double() = {-100, -100, -50, 0}
        p.Ec2_ParametriMateriale(0, 4, 0, x, y, x, y, 0, r)
        Assert.AreEqual(0, r)
    End Sub

    <Test>
    Public Sub TolleranzaNullaEdAreaNulla()
        Dim p As PfdEc2 = Sezione()
        Dialoghi.Azzera()
        ' A zero tolerance on N makes the solver stop with error 99 and show one dialog.
        p.tolsol_ec2(3) = 0
        p.Ec2_calcolodeformazioni()
        Assert.AreEqual(99, p.errore_ec2)
        Assert.AreEqual(1, Dialoghi.Visti().Length)
        p = Sezione()
        ' Setting index 4 as well zeroes every vertex of the rectangle, so the area is null.
        For v As Integer = 0 To 4 : p.zsez_ec2(0, v) = 0 : p.ysez_ec2(0, v) = 0 : Next
        ' With msgerr_ec2 = 1, error 4 is reported in a dialog titled EC2 CALCOLO REAZIONI.
        p.msgerr_ec2 = 1
        Dialoghi.Azzera()
        p.Ec2_calcolodeformazioni()
        Assert.AreEqual(4, p.errore_ec2)
        Assert.AreEqual({"EC2 CALCOLO REAZIONI"}, Dialoghi.Visti())
    End Sub

    '---------------------------------------------------------------- J12

    <Test>
    Public Sub StampaMateriali()
        Dim p As PfdEc2 = Sezione()
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "mat.txt")
        ' The last argument controls the strain diagram tables: 0 prints none, 1 adds one Epsilon
        ' table for each of the two materials.
        p.Ec2_stampamateriali(nome, 10, 0, 6, 0)
        Dim righe As String() = File.ReadAllLines(nome)
        CollectionAssert.Contains(righe, "Numero materiali: 2")
        CollectionAssert.Contains(righe, "Descrizione : cls_slu")
        Dim i As Integer = Array.IndexOf(righe, "Descrizione : ferri_slu")
        ' Point 1 of the steel opens the flat yield segment: a = 0, b = 0, c = -fyd.
        Assert.AreEqual({"1", "0", "0", "-3913", ""}, righe(i + 5).Split("|"c).Where(Function(c, k) k <> 1).Select(Function(c) c.Trim()).ToArray())
        Assert.IsFalse(righe.Any(Function(l) l.StartsWith("Epsilon")))
        p.Ec2_stampamateriali(nome, 10, 0, 6, 1)
        righe = File.ReadAllLines(nome)
        Assert.AreEqual(2, righe.Count(Function(l) l.StartsWith("Epsilon")))
        ' Each breakpoint appears once as a marked row of the diagram.
        Assert.AreEqual(3 + 5, righe.Count(Function(l) l.Contains("----------  ")))
        ' The parabola reaches -fcd at strain -0.002, which appears as a marked row of the
        ' concrete diagram.
        CollectionAssert.Contains(righe.Select(Function(l) String.Join("|", l.Split("|"c).Take(2).Select(Function(c) c.Trim()))), "-0.002|-141.67")
    End Sub

    <Test>
    Public Sub StampaDatabase()
        Dim p As PfdEc2 = Sezione()
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "db.txt")
        p.Ec2_stampadatabase(nome, 0)
        Dim righe As String() = File.ReadAllLines(nome)
        Dim campi = Function(l As String) l.Split("|"c).Select(Function(c) c.Trim()).ToArray()
        CollectionAssert.Contains(righe, "Numero contorni [nrocon_ec2%](I): 1")
        Dim i As Integer = Array.IndexOf(righe, "Numero vertici           (I): 4")
        ' Vertex 0 of contour 0 is the top-left corner, z -15 and y 50.
        Assert.AreEqual({"0-0", "-15", "50", ""}, campi(righe(i + 2)))
        i = Array.IndexOf(righe, " ------------------------------- Numero ferri (I): 2")
        Assert.AreEqual({"1", "0", "4", "10", "1", "0", ""}, campi(righe(i + 3)))
        ' The load row lists the three components of solage_ec2.
        Assert.AreEqual({"[solage_ec2#]  (I)", "1000000", "0", "-50000", ""}, campi(righe.First(Function(l) l.StartsWith("[solage_ec2#]"))))
    End Sub

    '---------------------------------------------------------------- J13

    <Test>
    Public Sub MomentoResistenteSLU()
        Dim r As Integer
        ' As fyd z with z = d - 0.4 x and x = As fyd / (0.8 b fcd), the compression bars left out.
        Dim atteso = Function(af As Double) af * FYD * (46 - 0.4 * af * FYD / (0.8 * 30 * FCD))
        ' Worked: x = 39130 / 3400.08 = 11.51, z = 46 - 4.60 = 41.40, M about 1.62e6; the 3%
        ' margin covers the compression bars.
        Dim m0 As Double = CA.MomRot_SezRett_SLU(New PfdEc2(), 30, 50, 4, 10, 4, 5, FCD, FYD, FYD, 1, 0, r)
        Assert.AreEqual(1, r)
        Assert.AreEqual(atteso(10), m0, atteso(10) * 0.03)
        ' Sign -1 reverses the bending, so the 5 cm2 bar is in tension and the moment is negative.
        Assert.AreEqual(-atteso(5), CA.MomRot_SezRett_SLU(New PfdEc2(), 30, 50, 4, 10, 4, 5, FCD, FYD, FYD, -1, 0, r), atteso(5) * 0.03)
        ' A compressive N of 50000 raises the moment by more than N times 10 cm.
        Assert.Greater(CA.MomRot_SezRett_SLU(New PfdEc2(), 30, 50, 4, 10, 4, 5, FCD, FYD, FYD, 1, -50000, r), m0 + 50000 * 10)
    End Sub

    <Test>
    Public Sub MomentoResistenteTensioniAmmissibili()
        Dim r As Integer
        ' Cracked elastic section with n = 15: x = 15.7 cm, the steel at 2550 governs.
        Assert.AreEqual(1045000, CA.MomRot_SezRett_TA(New PfdEc2(), 30, 50, 4, 10, 4, 5, 97.5, 2550, 1, 0, r), 1045000 * 0.005)
        Assert.AreEqual(1, r)
    End Sub

    <Test>
    Public Sub SenzaFerriOSenzaEquilibrioNessunMomento()
        Dim r As Integer
        ' With no steel there is no moment, and r = 0.
        Assert.AreEqual(0, CA.MomRot_SezRett_SLU(New PfdEc2(), 30, 50, 4, 0, 4, 0, FCD, FYD, FYD, 1, 0, r))
        Assert.AreEqual(0, r)
        ' N = -1e7 exceeds the concrete alone, 1500 x 141.67 = 212505, so no equilibrium is found.
        Assert.AreEqual(0, CA.MomRot_SezRett_SLU(New PfdEc2(), 30, 50, 4, 10, 4, 5, FCD, FYD, FYD, 1, -10000000, r))
        Assert.AreEqual(0, r)
        Assert.AreEqual(0, CA.MomRot_SezRett_TA(New PfdEc2(), 30, 50, 4, 0, 4, 0, 97.5, 2550, 1, 0, r))
        Assert.AreEqual(0, r)
    End Sub

    '---------------------------------------------------------------- J14

    <TestCase(5.0, 0)>
    <TestCase(30.0, 1)>
    Public Sub ChiRompeEXsuD(ByVal af As Double, ByVal rompe As Integer)
        Dim p As New PfdEc2()
        Dim r, chirompe As Integer
        Dim xd As Double
        CA.SezioneRettangolareInserisci(p, 30, 50, r)
        CA.InserisciDueFerriSecchi(p, 4, af, 46, 0)
        CA.MomRot_datifissi_SLU(p, FCD, FYD, FYD)
        ' The ultimate strains are 0.0035 for concrete and 0.01 for steel; chirompe tells which
        ' limit governs, and xd is the neutral axis depth over d.
        Assert.Greater(CA.MomRott_sezionequalunque(p, 0, 0.0035, 0.01, 1, 1, chirompe, xd), 0)
        Assert.AreEqual(rompe, chirompe)
        ' Below 0.0035 / 0.0135 the steel reaches its limit first.
        Assert.AreEqual(rompe = 1, xd > 0.0035 / 0.0135)
        ' Reversed bending puts the zero-area top bar in tension: chirompe 3, xd 0.
        CA.MomRott_sezionequalunque(p, 0, 0.0035, 0.01, -1, 1, chirompe, xd)
        Assert.AreEqual({3.0, 0.0}, {chirompe, xd})
        ' A load this large returns 0 with chirompe 2.
        Assert.AreEqual(0, CA.MomRott_sezionequalunque(p, -10000000, 0.0035, 0.01, 1, 1, chirompe, xd))
        Assert.AreEqual(2, chirompe)
    End Sub

    <Test>
    Public Sub VerticeZeroDelSecondoContornoInCima()
        ' A 30x40 rectangle with a triangle on top whose vertex 0 is the apex at y = 50.
        Dim p As New PfdEc2()
        Dim r, chirompe As Integer
        Dim xd As Double
        CA.SezioneRettangolareInserisci(p, 30, 40, r)
        ' Contour 1 has three vertices plus a closing slot (index 3) that repeats vertex 0.
        p.nrocon_ec2 = 2 : p.nrover_ec2(1) = 3
        Dim z As Double() = {0, 15, -15, 0}, y As Double() = {50, 40, 40, 50}
        For v As Integer = 0 To 3 : p.zsez_ec2(1, v) = z(v) : p.ysez_ec2(1, v) = y(v) : Next
        CA.InserisciDueFerriSecchi(p, 4, 30, 46, 0)
        CA.MomRot_datifissi_SLU(p, FCD, FYD, FYD)
        CA.MomRott_sezionequalunque(p, 0, 0.0035, 0.01, 1, r, chirompe, xd)
        Assert.AreEqual({1, 1}, {r, chirompe})
        ' The concrete limit is reached at the apex, the highest point of the section.
        Assert.AreEqual(-0.0035, p.Ec2_equilibrio_(0, 50), 0.000000001)
    End Sub

    <Test>
    Public Sub MomentoDiDecompressione()
        Dim p As New PfdEc2()
        Dim r As Integer
        Dim xd As Double
        CA.SezioneRettangolareInserisci(p, 30, 50, r)
        ' Only the compressed material is defined, so the tensile side carries nothing.
        p.Utl_InserMaterElastCompress(-0.01, 300000)
        ' Triangular stress over the whole height: the resultant N acts h/6 from the centroid.
        Assert.AreEqual(150000 * 50 / 6, CA.MomDecompr_sezionequalunque(p, -150000, 0.01, 0, 1, 1, xd), 1)
        ' At decompression the strain is zero at the bottom edge, and xd = 1 spans the full
        ' height.
        Assert.AreEqual(0, p.Ec2_equilibrio_(0, 0), 0.0000001)
        Assert.AreEqual(1, xd)
    End Sub

    <Test>
    Public Sub AggiustaSezione()
        Dim p As New PfdEc2()
        Dim r As Integer
        Dim m As String = Nothing
        CA.SezioneRettangolareInserisci(p, 30, 50, r)
        CA.InserisciDueFerriSecchi(p, 4, 10, 46, 5)
        ' The first call moves the section down 50 cm, so its top is at y 0; the bars go with it.
        CA.AggiustaSezione(p, r, m)
        Assert.AreEqual({"1", "|PosizioneSezioneEferri=centrata|"}, {r.ToString(), m})
        Assert.AreEqual({0.0, -50.0, -4.0, -46.0}, {p.ysez_ec2(0, 0), p.ysez_ec2(0, 2), p.yfer_ec2(0), p.yfer_ec2(1)})
        CA.AggiustaSezione(p, r, m)
        ' A section already in place is left alone, and the message is empty.
        Assert.AreEqual("", m)
        ' Reversed and open: the closing vertex is set, then the order turned.
        p.nrofer_ec2 = 0
        p.nrover_ec2(0) = 3
        ' The slot at index 3 holds (7, 7) and must be overwritten with vertex 0.
        Dim z As Double() = {0, 0, 10, 7}, y As Double() = {0, -10, 0, 7}
        For v As Integer = 0 To 3 : p.zsez_ec2(0, v) = z(v) : p.ysez_ec2(0, v) = y(v) : Next
        CA.AggiustaSezione(p, r, m)
        Assert.AreEqual("|VerticeDopoUltimo=impostato|Rotazione=invertita|PosizioneSezioneEferri=centrata|", m)
        ' Reversed order: (10,0), (0,-10), (0,0), then centred in z by -5; the closing vertex
        ' copies the new vertex 0.
        Assert.AreEqual({5.0, -5.0, -5.0, 5.0}, {p.zsez_ec2(0, 0), p.zsez_ec2(0, 1), p.zsez_ec2(0, 2), p.zsez_ec2(0, 3)})
        Assert.AreEqual({0.0, -10.0, 0.0, 0.0}, {p.ysez_ec2(0, 0), p.ysez_ec2(0, 1), p.ysez_ec2(0, 2), p.ysez_ec2(0, 3)})
        ' All vertices now lie on y 0, which gives the null area error.
        p.ysez_ec2(0, 1) = 0
        CA.AggiustaSezione(p, r, m)
        Assert.AreEqual({"0", "|Errore=Area_nulla|"}, {r.ToString(), m})
        ' With a hole count set, the section is reported as not suitable.
        p.nrofor_ec2 = 1
        CA.AggiustaSezione(p, r, m)
        Assert.AreEqual({"0", "|Errore=Sezione_non_adatta|"}, {r.ToString(), m})
    End Sub
End Class
