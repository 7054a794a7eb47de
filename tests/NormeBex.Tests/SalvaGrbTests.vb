Imports System.IO
Imports NUnit.Framework

' J5: a drawing composed through SalvaGrb and written by dp2_salvagrb.
<TestFixture>
Public Class SalvaGrbTests

    ' The fields of one record, each right-aligned in a column of 20 characters.
    Private Shared Function Rec(ParamArray campi() As String) As String
        Return String.Concat(campi.Select(Function(c) c.PadLeft(20)))
    End Function

    <Test>
    Public Sub ScriveUnDisegnoCompleto()
        Dim g As New SalvaGrb()
        Dim r As Integer
        g.dp2_aggiungisegmento(0, 0, 100, 0, 1, 0, 0, r)
        g.dp2_aggiungisegmento(100, 0, 100, 50, 2, 1, 0, r)
        g.dp2_CerchioArco(0, 0, 10, 0, 0, 10, 3, 0, 0, r)
        g.dp2_aggiungitesto(50, 25, 1, 0, 0, 0, "Trave", r)
        g.dp2_aggiungiquota(0, 0, 100, 0, 1, "X", 0, -20, r)
        Dim f As Integer = g.dp2_aggiungiferronuovo_(0, -5, 1.6, 2, 0, r)
        g.dp2_aggiungitrattoferro(f, 100, -5, r)
        Assert.AreEqual(1, r)
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "d.grb")
        g.dp2_salvagrb(nome, r)
        Assert.AreEqual(1, r)
        Dim atteso As String() = {
            Rec("4"), Rec("50", "1", "0"), Rec("0"), Rec("0"), Rec("0"), Rec("0"), Rec("0"),
            " 0", Rec("0", "100"), Rec("-5", "50"),
            " 8", Rec("0", "0"), Rec("100", "0"), Rec("100", "50"), Rec("10", "0"), Rec("0", "10"), Rec("50", "25"), Rec("0", "-5"), Rec("100", "-5"),
            " 0",
            " 2", Rec("0", "1"), Rec("1", "0", "0"), Rec("1", "2"), Rec("2", "1", "0"),
            " 1", Rec("0", "3", "4"), Rec("3", "0", "0"),
            " 1", Rec("5", "1", "0", "0", "0"), "Trave",
            Rec("0"), Rec("0"),
            " 1", Rec("0", "1", "-1", "X"), Rec("1", "-20", "0"), "Stringa_di_default",
            " 1", Rec("0"), Rec("0"), Rec("2", "0", "1.6", "0"), Rec("-1", "1", "0", "6"),
            " 1", Rec("7", "1", "-1"), Rec("Stringa_di_default"),
            Rec("1"), Rec("-1", "0", "1"), Rec("Stringa_di_default"), Rec("-1", "0", "0")}
        Assert.AreEqual(atteso, File.ReadAllLines(nome))
    End Sub

    <Test>
    Public Sub PuntiEntroLaTolleranzaCondividonoLaCoordinata()
        Dim g As New SalvaGrb()
        Dim r As Integer
        Dim p As Integer = g.dp2_puntacoordinata_(1, 1, r)
        Assert.AreEqual(p, g.dp2_puntacoordinata_(1.000005, 0.999995, r))
        Assert.AreNotEqual(p, g.dp2_puntacoordinata_(1.00002, 1, r))
    End Sub

    <Test>
    Public Sub TabellaPienaDaRitorno0ELasciaIlConteggio()
        Dim g As New SalvaGrb(MaxCoordinate:=2, MaxLinee:=1)
        Dim r As Integer
        g.dp2_aggiungisegmento(0, 0, 1, 0, 0, 0, 0, r)
        Assert.AreEqual(1, r)
        Dialoghi.Azzera()
        g.dp2_aggiungisegmento(1, 0, 0, 0, 0, 0, 0, r)
        Assert.AreEqual(0, r)
        g.dp2_aggiungicoordinata(5, 5, r)
        Assert.AreEqual(0, r)
        ' Records that need a new point give their slot back.
        g.dp2_aggiungitesto(5, 5, 1, 0, 0, 0, "T", r)
        Assert.AreEqual(0, r)
        g.dp2_aggiungiquota(0, 0, 5, 5, 1, "X", 0, -20, r)
        Assert.AreEqual(0, r)
        g.dp2_aggiungiferronuovo_(5, 5, 1.6, 2, 0, r)
        Assert.AreEqual(0, r)
        Dim f As Integer = g.dp2_aggiungiferronuovo_(0, 0, 1.6, 2, 0, r)
        g.dp2_aggiungitrattoferro(f, 5, 5, r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({"DIMENSIONAMENTO MASSIMO"}, Dialoghi.Visti())
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "d.grb")
        g.dp2_salvagrb(nome, r)
        Dim righe As String() = File.ReadAllLines(nome)
        Assert.AreEqual(" 2", righe(10))
        Assert.AreEqual(" 1", righe(14))
        Assert.AreEqual({" 0", " 0", " 1"}, {righe(18), righe(21), righe(22)})
        Assert.AreEqual(" 0", righe(27))
    End Sub
End Class
