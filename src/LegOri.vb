' Loads angle values from the text file orientam in a working directory into angolo_ori, with
' numero_ori giving how many of them are valid. legori reads a count line and then one angle per
' line. Callers must run it before reading the array and should check ritorno, which ends as 1 on
' success and 0 after any error.
Imports System.IO
Imports NormeBex.generali.Module1_pubbliche

Public Class LegOri
    'dichiarazioni private
    Private TITOLOPROG As String = "LEGGI ORIENTAMENTI DA 3D"

    'dichiarazioni pubbliche
    Public Const LEORI001 As Integer = 100
    Public numero_ori As Integer
    ''' <summary>
    ''' Indices run from 0 to LEORI001, and only the first numero_ori entries are filled by the
    ''' latest successful read.
    ''' </summary>
    Public angolo_ori(LEORI001) As Double

    Sub legori(ByVal dirlav As String, Optional ByRef ritorno As Integer = 1)
        Dim strlett As String
        Dim i As Integer

        ritorno = 1

        Try
            Using file1 As New StreamReader(dirlav & "\" & "orientam")

                strlett = file1.ReadLine

                ' Legge il numero delle orientamenti
                numero_ori = Valore_(strlett, " ")

                ' ? NUMERO DI RECORDS ?
                If numero_ori > UBound(angolo_ori) Then
                    ' A count of 101 or more is rejected, so at most 100 angles are stored;
                    ' leaving the Using block this way still disposes the reader.
                    file1.Close()
                    GoTo errore_norbat
                End If

                ' Legge ogni singolo record
                For i = 0 To numero_ori - 1
                    strlett = file1.ReadLine

                    ' angolo
                    angolo_ori(i) = CType(strlett, Double)

                Next
                file1.Close()

                Exit Sub
            End Using

        Catch exc As Exception
            numero_ori = 0
            ritorno = 0
            MsgBox("Errore in lettura del file ORIENTAMENTI ." & Chr(13) & _
                   "Try: " & exc.Message, MsgBoxStyle.Information, TITOLOPROG)
        End Try
        Exit Sub

errore_norbat:

        numero_ori = 0
        ritorno = 0
        MsgBox("E' stato superato il dimensionamento massimo per le ORIENTAMENTI, il numero massimo ammesso e' : " & _
               Str(UBound(angolo_ori)) & ".", MsgBoxStyle.Exclamation, TITOLOPROG)
    End Sub
End Class
