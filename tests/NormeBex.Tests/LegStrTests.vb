Imports System.IO
Imports NUnit.Framework

' J1 and J2: the 3D structure reader and the geometry and look-ups on the model it loads.
<TestFixture>
Public Class LegStrTests

    ' A column (0,0,0)-(0,0,300), a beam (0,0,300)-(400,0,300) and a zero-length member named 0;
    ' coordinate 3 lies beyond 5000 and stays out of the bounds.
    Private Shared ReadOnly Modello As String() = {
        "4.01 release",
        "4 coordinate", "0 0 0", "0 0 300", "400 0 300", "9000 0 0",
        "2 nodi", "1 0 3", "10 1", "2 0 3", "20 0",
        "3 aste", "0 1 0 5", "1 0 0 0 0 0", "1 2 0 5", "2 0 0 0 0 0", "2 2 0 5", "0 0 0 0 0 0",
        "0 gusci", "0", "0", "0",
        "1 contorni", "Contorno esterno", "1.5 0 P",
        "0", "0", "0", "0", "0", "-", "-", "-", "-", "-", "-", "0", "0",
        "1 sollecitazioni", "1", "Permanenti", "-",
        "0", "0", "0",
        "1 [travi]", "7 Trave piano primo", "1", "2", "-", "-", "-", "-", "-",
        "1 [pilastri]", "3 Pilastro P1", "1", "1", "-", "-"}

    Private Shared ReadOnly Ingombri As String() = {"0 -15 0", "0 15 300", "-15 0 300", "415 0 300"}

    Private Shared Function Cartella(Optional ByVal modello As String() = Nothing, Optional ByVal nome As String = "struttur.str") As String
        Dim d As String = Dialoghi.Cartella()
        File.WriteAllLines(Path.Combine(d, nome), If(modello, LegStrTests.Modello))
        File.WriteAllLines(Path.Combine(d, "Ingombri"), Ingombri)
        Return d
    End Function

    Private Shared Function Carica() As LegStr
        Dim s As New LegStr()
        Dim r As Integer = -1
        s.legstr(Cartella(), , r)
        Assert.AreEqual(1, r)
        Return s
    End Function

    <Test>
    Public Sub LeggeIlModello()
        Dim s As LegStr = Carica()
        Assert.AreEqual("4.01", s.m3d_release)
        Assert.AreEqual({4, 2, 3, 1, 1, 1, 1}, {s.m3d_nco, s.m3d_nronod, s.m3d_nroast, s.m3d_nrocon, s.m3d_nrosol, s.m3d_trvnro, s.m3d_pilnro})
        Assert.AreEqual({0.0, 400.0, 0.0, 0.0, 0.0, 300.0}, {s.m3d_xmin, s.m3d_xmax, s.m3d_ymin, s.m3d_ymax, s.m3d_zmin, s.m3d_zmax})
        Assert.AreEqual({20, 0}, {s.m3d_nomnod(1), s.m3d_vinnod(1)})
        Assert.AreEqual({"Contorno esterno", "P"}, {s.m3d_descon(0), s.m3d_tipcon(0)})
        Assert.AreEqual(1.5, s.m3d_coecon(0))
        Assert.AreEqual("Permanenti", s.m3d_dessol(0))
        Assert.AreEqual({7, 3}, {s.m3d_trvid(0), s.m3d_pilid(0)})
        Assert.AreEqual({"Trave piano primo", "Pilastro P1"}, {s.m3d_trvdes(0), s.m3d_pildes(0)})
        Assert.AreEqual({2, 1}, {s.m3d_conast(s.m3d_trvppa(0)), s.m3d_conast(s.m3d_pilppa(0))})
        ' Ingombri holds records only for the two members with a positive name.
        Assert.AreEqual({-15.0, 0.0, 300.0, 415.0, 0.0, 300.0}, {s.m3d_x1_ing(1), s.m3d_y1_ing(1), s.m3d_z1_ing(1), s.m3d_x2_ing(1), s.m3d_y2_ing(1), s.m3d_z2_ing(1)})
        Assert.AreEqual({0.0, 0.0}, {s.m3d_x1_ing(2), s.m3d_x2_ing(2)})
    End Sub

    <Test>
    Public Sub AnteprimaSenzaRigaDiReleaseSiFermaDopoLeAste()
        Dim s As New LegStr()
        Dim r As Integer
        s.legstr(Cartella(Modello.Skip(1).Take(17).ToArray()), , r, 1, 1)
        Assert.AreEqual(1, r)
        Assert.AreEqual("0.0", s.m3d_release)
        Assert.AreEqual({4, 3, 0}, {s.m3d_nco, s.m3d_nroast, s.m3d_nrocon})
        Assert.AreEqual(0.0, s.m3d_x1_ing(1))
    End Sub

    <Test>
    Public Sub SenzaRigaDiReleaseFuoriAnteprimaDaErrore()
        Dim s As New LegStr()
        Dim r As Integer
        Dialoghi.Azzera()
        s.legstr(Cartella(Modello.Skip(1).ToArray()), , r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({"LEGGI STRUTTUR"}, Dialoghi.Visti())
    End Sub

    <Test>
    Public Sub ConteggioOltreIlMassimoDaRitorno0()
        Dim m As String() = CType(Modello.Clone(), String())
        m(22) = "201 contorni"
        Dim s As New LegStr()
        Dim r As Integer
        Dialoghi.Azzera()
        s.legstr(Cartella(m), , r, 0)
        Assert.AreEqual(0, r)
        Assert.IsEmpty(Dialoghi.Visti())
    End Sub

    <Test>
    Public Sub SenzaIngombriGliIngombriSonoAzzerati()
        Dim s As LegStr = Carica()
        Dim d As String = Cartella()
        File.Delete(Path.Combine(d, "Ingombri"))
        Dim r As Integer
        s.legstr(d, , r)
        Assert.AreEqual(1, r)
        Assert.AreEqual({0.0, 0.0}, {s.m3d_x1_ing(1), s.m3d_x2_ing(1)})
    End Sub

    <Test>
    Public Sub LeggeIlFileIndicatoDaNomfil()
        Dim s As New LegStr()
        Dim r As Integer
        s.legstr(Cartella(, "altro.str"), "altro.str", r)
        Assert.AreEqual(1, r)
        Assert.AreEqual(3, s.m3d_nroast)
    End Sub

    <Test>
    Public Sub GeometriaDelleAste()
        Dim s As LegStr = Carica()
        Assert.AreEqual({300.0, 400.0, 0.0}, {s.AstaLunghezza_(0), s.AstaLunghezza_(1), s.AstaLunghezza_(2)})
        Assert.AreEqual({0.0, 400.0}, {s.AstaProiezioneXY_(0), s.AstaProiezioneXY_(1)})
        Assert.AreEqual({1, 0, 0}, {s.AstaVerticale_(0), s.AstaVerticale_(1), s.AstaVerticale_(2)})
    End Sub

    <Test>
    Public Sub AssiLocaliDiPilastroETrave()
        Dim s As LegStr = Carica()
        Assert.AreEqual({0.0, 0.0, 1.0}, Asse(s, 0, 0))
        Assert.AreEqual({-1.0, 0.0, 0.0}, Asse(s, 0, 1))
        Assert.AreEqual({0.0, -1.0, 0.0}, Asse(s, 0, 2))
        Assert.AreEqual({1.0, 0.0, 0.0}, Asse(s, 1, 0))
        Assert.AreEqual({0.0, 0.0, 1.0}, Asse(s, 1, 1))
        Assert.AreEqual({0.0, -1.0, 0.0}, Asse(s, 1, 2))
    End Sub

    Private Shared Function Asse(ByVal s As LegStr, ByVal asta As Integer, ByVal asse_ As Integer) As Double()
        Dim v(2) As Double
        s.VersoreSistemaLocaleAsta(asta, asse_, v)
        Return v.Select(Function(c) Math.Round(c, 9) + 0.0).ToArray()
    End Function

    <Test>
    Public Sub RicercheDiPilastrataENodo()
        Dim s As LegStr = Carica()
        Assert.AreEqual(0, s.pilastrataasta_(1))
        Assert.AreEqual(-1, s.pilastrataasta_(2))
        Dim r As Integer
        Assert.AreEqual(1, s.PunNodoDaPunCor(2, r))
        Assert.AreEqual(1, r)
        Assert.AreEqual(-1, s.PunNodoDaPunCor(0, r))
        Assert.AreEqual(0, r)
    End Sub
End Class
