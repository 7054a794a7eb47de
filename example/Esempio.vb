Imports NormeBex
Imports NormeBex.FemUtl

' Ultimate resisting moment of a 30x50 section with 10 and 5 cm2 of steel, and a simply supported
' beam of 500 cm under a uniform load of 10 daN/cm. Units: cm, daN.
Module Esempio
    Sub Main()
        Dim ritorno As Integer
        Dim m As Double = PfdCA.CA.MomRot_SezRett_SLU(New PfdEc2(), 30, 50, 4, 10, 4, 5, 141.67, 3913, 3913, 1, 0, ritorno)
        Console.WriteLine("Momento resistente SLU 30x50, As 10 / A's 5 cm2: " & m.ToString("0") & " daN cm (ritorno " & ritorno & ")")

        Dim f As New fem2d()
        Dim n1 As Integer = Utili.AggiungiNodo_(f, 0, 0)
        Dim n2 As Integer = Utili.AggiungiNodo_(f, 500, 0)
        Utili.AggiungiAsta(f, n1, n2, 312500, 1500, 300000, ritorno)
        ' Unknowns: the two end rotations and the horizontal displacement of the second end.
        For i As Integer = 1 To 3 : Utili.AggiungiIncognita(f, ritorno) : Next
        f.fem_minc(1, 1) = 1 : f.fem_minc(1, 4) = 2 : f.fem_minc(1, 6) = 3
        Utili.AggiungiCaricoAstaVerticaleGlobale(f, 1, 10, 10)
        f.fem_risolvo_sistema_str(ritorno)
        If ritorno = 1 Then f.fem_risolvo_sistema_car(ritorno)
        Console.WriteLine("Trave appoggiata L=500, q=10: M mezzeria " & f.fem_mom_(1, 250).ToString("0") &
                          " daN cm, freccia " & f.fem_deform_(1, 250).ToString("0.0000") & " cm (ritorno " & ritorno & ")")
    End Sub
End Module
