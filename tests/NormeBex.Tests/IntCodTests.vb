Imports System.IO
Imports NUnit.Framework
Imports NormeBex.InCo

' J6 and J7: the script interpreter and the file of its variables.
<TestFixture>
Public Class IntCodTests

    ''' <summary>
    ''' Each script gets a fresh folder, so tests never read one another's files.
    ''' </summary>
    Private Shared Function Script(ParamArray righe() As String) As String
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "codice.txt")
        File.WriteAllLines(nome, righe)
        Return nome
    End Function

    Private Shared Function Valore(ByVal ic As IntCod, ByVal nome As String) As Double
        ' punvar_ gives -1 for an unknown name; the name is the failure message.
        Assert.AreNotEqual(-1, ic.punvar_(nome), nome)
        Return ic.va1_valore(ic.punvar_(nome))
    End Function

    <Test>
    Public Sub EseguiUnoScript()
        Dim ic As New IntCod()
        Dialoghi.Azzera()
        ' Worked: a = (2+1)*3 = 9, r = sqrt(9+7)-2 = 2, n = 1 since 9 > 8, m = 2 from the else
        ' branch, e = 7 with the false test skipped, s = 3*(0-9) = -27, and Exit Sub keeps e from
        ' becoming 99.
        ic.esegui(Script(
            "' commento", "rem nota", "dim a as double = 2", "dim n as integer", "const k as double = 3",
            "a = (vr(a)+1)*vr(k)", "dim r as double", "r = math.sqrt(vr(a)+7)-(1+1)",
            "if vr(a)>8 then", "n = 1", "else", "n = 2", "end if",
            "dim m as double", "if vr(a)<8 then", "m = 1", "else", "m = 2", "end if",
            "dim e as double", "if 1=1 then", "e = 7", "end if",
            "if 1=2 then", "e = 8", "end if",
            "dim s as double", "s = vr(k)*(0-vr(a))",
            "Exit Sub", "e = 99"))
        Assert.IsEmpty(Dialoghi.Visti())
        Assert.AreEqual(9.0, Valore(ic, "a"))
        Assert.AreEqual(2.0, Valore(ic, "r"))
        Assert.AreEqual(1.0, Valore(ic, "n"))
        Assert.AreEqual(2.0, Valore(ic, "m"))
        Assert.AreEqual(7.0, Valore(ic, "e"))
        Assert.AreEqual(-27.0, Valore(ic, "s"))
        ' Expected types are 1 for double and 0 for integer; lettur is 1 only for the constant.
        Assert.AreEqual({1, 0, 1}, {ic.va1_tipo(ic.punvar_("a")), ic.va1_tipo(ic.punvar_("n")), ic.va1_tipo(ic.punvar_("k"))})
        Assert.AreEqual({0, 1}, {ic.va1_lettur(ic.punvar_("a")), ic.va1_lettur(ic.punvar_("k"))})
    End Sub

    <Test>
    Public Sub EspressioniConParentesiFunzioniEVariabili()
        Dim ic As New IntCod()
        Dim r As Integer
        ic.DimVariabileDiretta("b", 4, r)
        Assert.AreEqual(9.0, ic.valutaespressione_("(1+2)*3", r))
        Assert.AreEqual(4.0, ic.valutaespressione_("math.sqrt(16)", r))
        Assert.AreEqual(8.0, ic.valutaespressione_("vr(b)*2", r))
        Assert.AreEqual(21.0, ic.valutaespressione_("(1+2)*(3+4)", r))
        ' Products come before sums and divisions run left to right: 2-3*4 = -10 and 8/2/2 = 2.
        Assert.AreEqual(-10.0, ic.valutaespressione_("2-3*4", r))
        Assert.AreEqual(2.0, ic.valutaespressione_("8/2/2", r))
        Assert.AreEqual(1.0, ic.valutaespressione_("math.round(math.sin(math.pi/2))", r))
        ic.DimVariabileDiretta("n", -2, r)
        Assert.AreEqual(-10.0, ic.valutaespressione_("2*(0-5)", r))
        Assert.AreEqual(-8.0, ic.valutaespressione_("vr(b)*vr(n)", r))
        ' Negative variable values are substituted correctly: 3-(-2) = 5 and 8/(-2) = -4.
        Assert.AreEqual(5.0, ic.valutaespressione_("3-vr(n)", r))
        Assert.AreEqual(-4.0, ic.valutaespressione_("8/vr(n)", r))
        Assert.AreEqual(1, r)
    End Sub

    <Test>
    Public Sub DecimaliConLaVirgolaEPiccoliValori()
        Dim ic As New IntCod()
        Dim r As Integer
        Dim prima As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under it-IT the comma is the decimal separator, so these check that decimals and values
        ' as small as 1e-5 still evaluate; Finally restores the culture for other tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            ic.DimVariabileDiretta("c", 1.5, r)
            ic.DimVariabileDiretta("p", 0.00001, r)
            Assert.AreEqual(3.0, ic.valutaespressione_("vr(c)*2", r))
            Assert.AreEqual(3.0, ic.valutaespressione_("(1+0.5)*2", r))
            Assert.AreEqual(Math.PI * 2, ic.valutaespressione_("math.pi*2", r), 0.000000001)
            Assert.AreEqual(0.00002, ic.valutaespressione_("vr(p)*2", r), 1.0E-15)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = prima
        End Try
    End Sub

    <Test>
    Public Sub TestSuOgniOperatore()
        Dim ic As New IntCod()
        Dim r As Integer
        Dim casi As String() = {"3>2", "2>2", "3<2", "2<3", "3>=3", "2>=3", "3<=3", "4<=3", "1=1.0000005", "1=2"}
        ' "1=1.0000005" counts as equal, so equality allows a difference of at least 5e-7.
        Assert.AreEqual({1, 0, 0, 1, 1, 0, 1, 0, 1, 0}, casi.Select(Function(c) ic.valutatest_(c, r)).ToArray())
        Assert.AreEqual(1, r)
        Dialoghi.Azzera()
        ' Text without a comparison gives 0, ritorno 0 and a dialog titled "Valutazione test".
        Assert.AreEqual(0, ic.valutatest_("3", r))
        Assert.AreEqual(0, r)
        Assert.AreEqual({"Valutazione test"}, Dialoghi.Visti())
    End Sub

    ' Each error shows its message and stops the script: the line after it is not run.
    <TestCase("const k as double = 3", "k = 4", "Assegnazione variabile")>
    <TestCase("dim k as double", "z = 4", "Assegnazione variabile")>
    <TestCase("dim k as double", "k = (1+2", "Valuta espressione")>
    <TestCase("dim k as double", "if 1=1 then", "Interpreta codice")>
    Public Sub ErroriFermanoLoScript(ByVal prima As String, ByVal errata As String, ByVal titolo As String)
        Dim ic As New IntCod()
        Dialoghi.Azzera()
        ic.esegui(Script(prima, errata, "dim dopo as double"))
        ' The declaration after the faulty line never runs, so "dopo" is unknown.
        Assert.AreEqual(-1, ic.punvar_("dopo"))
        CollectionAssert.Contains(Dialoghi.Visti(), titolo)
        CollectionAssert.Contains(Dialoghi.Visti(), "Interpreta codice")
    End Sub

    <Test>
    Public Sub FileMancante()
        Dim ic As New IntCod()
        Dim r As Integer
        Dialoghi.Azzera()
        ic.leggicodice(Path.Combine(Dialoghi.Cartella(), "manca.txt"), r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({"Interpreta codice"}, Dialoghi.Visti())
    End Sub

    <Test>
    Public Sub SalvaVariabiliSuFile()
        Dim ic As New IntCod()
        Dim r As Integer
        ic.DimVariabileDiretta("B", 4.5, r)
        ic.DimVariabiledatesto("const n as integer = 2", r, 1)
        Dim nome As String = Path.Combine(Dialoghi.Cartella(), "variabili.txt")
        ic.SalvaVariabiliSuFile(nome)
        ' Three header lines precede one row per variable, numbered from 0 in declaration order;
        ' the name B is written as b.
        Dim righe As String() = File.ReadAllLines(nome)
        Assert.AreEqual(5, righe.Length)
        Assert.AreEqual({"0", "b", "4.5", "1", "0", "1", ""}, righe(3).Split("|"c).Select(Function(c) c.Trim()).ToArray())
        Assert.AreEqual({"1", "n", "2", "0", "1", "1", ""}, righe(4).Split("|"c).Select(Function(c) c.Trim()).ToArray())
        ' Columns are fixed-width: the first "|" after position 8 falls at the same place in the
        ' header and the first row.
        Assert.AreEqual(righe(2).IndexOf("|"c, 8), righe(3).IndexOf("|"c, 8))
    End Sub
End Class
