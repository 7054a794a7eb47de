' Loads external constraint records from the text file vincoli_ in a working directory into the
' public arrays tipvin and datvin, with nrovin giving how many are valid. legvin reads a count
' line, then two lines per record. The first line supplies x, y, z and a one-character type; the
' second supplies three direction values and two plane values. Callers run it first and check
' ritorno, which ends as 1 on success and 0 after an error, in which case nrovin is reset to 0.
Imports System.IO
Imports NormeBex.generali.Module1_pubbliche

Public Class LegVin
    'dichiarazioni private
    Private TITOLOPROG As String = "LEGGI VINCOLI"

    'dichiarazioni pubbliche
    Public Const V3D001 As Integer = 1000
    Public nrovin As Integer = 0
    Public tipvin(V3D001) As Char
    ''' <summary>
    ''' Row i holds record i, with columns laid out as listed below, and tipvin(i) carries the same
    ''' record's type.
    ''' </summary>
    Public datvin(V3D001, 7) As Double
    ' 0-x; 1-y; 2-z; 3-ggx; 4-ggy; 5-ggz; 6-px, 7-py

    Sub legvin(ByVal dirlav As String, Optional ByRef ritorno As Integer = 1)
        Dim strlett As String
        Dim i As Integer

        ritorno = 1

        Try
            Using file1 As New StreamReader(dirlav & "\" & "vincoli_")

                strlett = file1.ReadLine

                ' Legge il numero delle vincoli
                nrovin = Valore_(strlett, " ")

                ' ? NUMERO DI RECORDS ?
                If nrovin > UBound(tipvin) Then
                    file1.Close()
                    ' Counts above V3D001 (1000) are rejected; leaving the Using block by GoTo
                    ' still disposes the reader.
                    GoTo errore_norbat
                End If

                ' Legge ogni singolo record
                For i = 0 To nrovin - 1
                    ' Each record spans two lines, so a file with nrovin = 3 needs 7 lines in
                    ' total, including the count line.
                    strlett = file1.ReadLine

                    ' coord x
                    datvin(i, 0) = CType(Valore_(strlett, " "), Double)
                    ' coord. y
                    datvin(i, 1) = CType(Valore_(strlett, " "), Double)
                    ' coord z
                    datvin(i, 2) = CType(Valore_(strlett, " "), Double)
                    ' tipo vincolo
                    tipvin(i) = CType(Trim(Valore_(strlett, " ")), Char)

                    ' lettura seconda riga
                    strlett = file1.ReadLine
                    ' coen. direzione x
                    datvin(i, 3) = CType(Valore_(strlett, " "), Double)
                    ' coen. direzione y
                    datvin(i, 4) = CType(Valore_(strlett, " "), Double)
                    ' coen. direzione z
                    datvin(i, 5) = CType(Valore_(strlett, " "), Double)
                    ' piano X
                    datvin(i, 6) = CType(Valore_(strlett, " "), Double)
                    ' piano Y
                    datvin(i, 7) = CType(Valore_(strlett, " "), Double)

                Next

                file1.Close()

                Exit Sub
            End Using

        Catch exc As Exception
            nrovin = 0
            ritorno = 0
            MsgBox("Errore in lettura del file VINCOLI_ (vincoli esterni)." & Chr(13) & _
                    "Try: " & exc.Message, MsgBoxStyle.Information, TITOLOPROG)
        End Try
        Exit Sub

errore_norbat:

        nrovin = 0
        ritorno = 0
        MsgBox("Errore in lettura dei vincoli esterni: superato il dimensionamento massimo.", _
               MsgBoxStyle.Information, TITOLOPROG)
    End Sub
End Class
